' Lists the shared formulas and copies the ticked ones into the form rule given by RID, then
' closes the host window W. Loaded reads the rows of SYS_VIEW_FORMULA_SHARE where ISSHARE='1' into
' T and binds the grid to T.Rows. OK walks those same rows, so Loaded must have succeeded first.
' For each ticked row, OK queues four INSERT...SELECT statements on CmdB, and a single Execute
' call sends them all. The caller must set W and RID before the control is shown.
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls
Public Class ChildShare
    Public W As C1Window
    Public RID As String '接收表单规则ID
    ''' <summary>
    ''' Holds the loaded share rows. OK reads each row's "选择" checkbox column from this table.
    ''' </summary>
    Dim T As System.Data.Wpf.Sqlite.DataTable
    Private Sub ChildShare_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler stops the query from running again if the control is loaded a
        ' second time.
        RemoveHandler Me.Loaded, AddressOf ChildShare_Loaded
        '列出所有共享公式
        Call ClearCmdB()
        CmdB.CommandText = "SELECT * FROM SYS_VIEW_FORMULA_SHARE WHERE ISSHARE='1'"
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        Dim Res As DbCommandExecuteResult = CmdB.Execute
        If Res.ErrMsg = "" Then
            T = Res.ReaderResult
            GridShare.ItemsSource = T.Rows
            Res.ReaderResult = Nothing
            GC.Collect()
        Else
            ' On a query error the window closes with no message, so OK can never run while T is
            ' still unset.
            W.Close()
        End If
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub
    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        '共享公式选择数据检查
        Dim N As Boolean = False

        Call ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        ' In Transaction mode, the items added to CmdB.Transaction in the loop below are sent
        ' together by the one Execute call after the loop.
        CmdB.ExecuteType = DbExecuteType.Transaction
        ' The loop runs from 1 to Count and indexes with I - 1. With zero rows nothing is queued
        ' and N stays False.
        For I As Integer = 1 To T.Rows.Count
            If T.Rows(I - 1)("选择") = True Then
                ' A fresh GUID per copied formula lets the four inserts tie the new list, fill and
                ' table rows to the new header. For example, source FID X is copied under new FID
                ' G in all four tables.
                Dim FId As String = System.Guid.NewGuid.ToString
                ' Single quotes are doubled so the values can sit inside SQL string literals. For
                ' example, a'b becomes a''b.
                Dim SRID As String = Replace(RID, "'", "''")
                Dim SFId As String = Replace(T.Rows(I - 1)("FID").ToString, "'", "''")
                Dim ITEM = New TransactionItem
                ' The copy gets SEQ 1000 and ISSHARE '0', so it belongs to RID as an unshared
                ' formula.
                ITEM.CommandText = "INSERT INTO SYS_FORMULA SELECT '" & FId & "' AS FID,'" & SRID & "' AS RID,1000 AS SEQ,[FORMULANAME],[ISENABLE],[FORMULATYPE],[FORMULACONTENT],[FORMULAWHERE],[FILLTABLE],[EXECADD],[EXECEDIT],[EXECVIEW],[EXECCHANGE],[EXECMANAGE],[EXECSAVE],[EXECDEL],[DELETEROW],[BUTTON],[ISCLEARALL],[ISCLEARFILL],'0' AS ISSHARE,[EXECSAVETYPE],[ISDISTINCT],[WHERESITE],[ISFILLDETAIL],[ISSQL],[FORMULAREMARK],[ISFLOW],[FLOWNODES],[COLUMNSORT],[ISPROCEDURE],[ISTOP],[ISGROUP],[ISCOLSUM],[ISROWSUM],[ISMS],[LISTWC],[EXECSUBMIT],[ISTEMPTABLE],[ISCLEARMATCH],[ISSINGLE],[ISPREVIEW],[ISUL],[VC],[VM],[VN],[EXECBACK] FROM SYS_FORMULA WHERE FID='" & SFId & "'"
                ITEM.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(ITEM)
                ITEM = New TransactionItem
                ITEM.CommandText = "INSERT INTO SYS_FORMULA_LIST([RID],[FID],[SOURCE],[SOURCEALIAS],[ORDERBY],[FILLFIELD],[CHAGEFIELD],[HIDEFIELD],[DEFAULTRETURN],[ISBOOL],[ISIMAGE],[FIELDFORMAT]) SELECT '" & SRID & "' AS RID,'" & FId & "' AS FID,[SOURCE],[SOURCEALIAS],[ORDERBY],[FILLFIELD],[CHAGEFIELD],[HIDEFIELD],[DEFAULTRETURN],[ISBOOL],[ISIMAGE],[FIELDFORMAT] FROM SYS_FORMULA_LIST WHERE FID='" & SFId & "'"
                ITEM.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(ITEM)
                ITEM = New TransactionItem
                ' ORDER BY ID inserts the fill rows in the same order as the source rows.
                ITEM.CommandText = "INSERT INTO SYS_FORMULA_FILL(RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) SELECT '" & SRID & "' AS RID,'" & FId & "' AS FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY FROM SYS_FORMULA_FILL WHERE FID='" & SFId & "' ORDER BY ID"
                ITEM.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(ITEM)
                ITEM = New TransactionItem
                ITEM.CommandText = "INSERT INTO SYS_FORMULA_TABLE([FID],[TABLEALIAS],[TABLENAME]) SELECT '" & FId & "' AS FID,[TABLEALIAS],[TABLENAME] FROM SYS_FORMULA_TABLE WHERE FID='" & SFId & "'"
                ITEM.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(ITEM)
                N = True
            End If
        Next
        ' If nothing is ticked, a prompt is shown and the window stays open without executing
        ' anything.
        If N = False Then
            T_STATE.Text = "请选择需要复制的共享公式！"
            Exit Sub
        End If
        Dim Res As DbCommandExecuteResult = CmdB.Execute
        If Res.ErrMsg = "" Then
            W.Close()
        Else
            ' On failure the error is shown and the dialog stays open, so the user can change the
            ' selection and retry.
            C1.WPF.C1MessageBox.Show(Res.ErrMsg, MsgT3 & "E4023", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Exit Sub
        End If
    End Sub
End Class
