' Fills a list box with the tables or views that belong to the node selected in a template tree,
' works out the next formula sequence number, checks whether any execute option is ticked, and
' passes a Yes answer on to SQL generation. Both queries share the command object CmdB, which each
' method resets with ClearCmdB before setting text, reader mode and text command type, then
' executing.
Imports System.Drawing.Imaging
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Data.Wpf.Sqlite
Imports Microsoft.Win32
Imports C1.C1Excel
Imports C1.WPF
Imports C1.WPF.C1Chart

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Two fixed tree IDs list the dbo views, or the dbo tables whose names start with USER_; any
    ''' other ID lists the SYS_TABLE rows with a matching RID, in SEQ order.
    ''' </summary>
    Private Sub TreeTemp_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TreeTemp.SelectionChanged
        Dim TempID As String = GetTreeID()

        ' CmdB is shared, so it is cleared first so that no settings from an earlier query carry
        ' over.
        ClearCmdB()
        If TempID = "BAFE5928-5350-49F6-9A12-21E1C0A5830" Then '视图
            CmdB.CommandText = "SELECT OBJECT_ID AS VIEWID,V.[NAME] AS VIEWNAME, S.[NAME] AS [SCHEMA] FROM SYS.VIEWS AS V,SYS.SCHEMAS AS S WHERE V.SCHEMA_ID = S.SCHEMA_ID AND S.[NAME] = 'dbo'"
        ElseIf TempID = "BAFE5927-5351-49F6-9A12-21E1C0A5830" Then '用户表
            CmdB.CommandText = "SELECT OBJECT_ID AS VIEWID,V.[NAME] AS VIEWNAME, S.[NAME] AS [SCHEMA] FROM SYS.TABLES AS V,SYS.SCHEMAS AS S WHERE  V.SCHEMA_ID = S.SCHEMA_ID AND S.[NAME] = 'dbo' AND LEFT(V.NAME,5)='USER_'"
        Else
            ' Single quotes in the ID are doubled so the value stays inside the SQL string
            ' literal.
            CmdB.CommandText = "SELECT * FROM SYS_TABLE WHERE RID='" & Replace(TempID, "'", "''") & "' ORDER BY SEQ"
        End If
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        Dim Result As DbCommandExecuteResult = CmdB.Execute()

        ' The list is cleared before the error check, so a failed query leaves it empty.
        ListNot.Items.Clear()

        If Result.ErrMsg = "" Then
            ' The loop counts from 1, so each row is read at index i - 1.
            For i As Integer = 1 To Result.ReaderResult.Rows.Count
                Dim LBI As New ListBoxItem
                If TempID = "BAFE5928-5350-49F6-9A12-21E1C0A5830" Then '视图
                    LBI.Content = Result.ReaderResult.Rows(i - 1)("VIEWNAME").ToString
                    ' The tag is "objectid.dbo|name", so view 123 named V1 gives "123.dbo|V1".
                    ' User tables use ".dbu" and SYS_TABLE rows use "TID|TABLENAME", so the text
                    ' after "|" is always the table or view name.
                    LBI.Tag = Result.ReaderResult.Rows(i - 1)("VIEWID").ToString & ".dbo|" & Result.ReaderResult.Rows(i - 1)("VIEWNAME").ToString
                ElseIf TempID = "BAFE5927-5351-49F6-9A12-21E1C0A5830" Then '用户表
                    LBI.Content = Result.ReaderResult.Rows(i - 1)("VIEWNAME").ToString
                    LBI.Tag = Result.ReaderResult.Rows(i - 1)("VIEWID").ToString & ".dbu|" & Result.ReaderResult.Rows(i - 1)("VIEWNAME").ToString
                Else
                    LBI.Content = Result.ReaderResult.Rows(i - 1)("TABLEALIAS").ToString
                    LBI.Tag = Result.ReaderResult.Rows(i - 1)("TID").ToString & "|" & Result.ReaderResult.Rows(i - 1)("TABLENAME").ToString
                End If
                ListNot.Items.Add(LBI)
            Next
        Else
            C1.WPF.C1MessageBox.Show(Result.ErrMsg, MsgT3 & "E4031", C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Returns True at the first of the nine execute checkboxes that is checked, and False when
    ''' none are.
    ''' </summary>
    Private Function GetExec() As Boolean
        GetExec = False
        If ExecAdd.IsChecked Then GetExec = True : Exit Function
        If ExecEdit.IsChecked Then GetExec = True : Exit Function
        If ExecView.IsChecked Then GetExec = True : Exit Function
        If ExecChange.IsChecked Then GetExec = True : Exit Function
        If ExecDel.IsChecked Then GetExec = True : Exit Function
        If ExecSave.IsChecked Then GetExec = True : Exit Function
        If ExecManage.IsChecked Then GetExec = True : Exit Function
        If ExecSub.IsChecked Then GetExec = True : Exit Function
        If ExecBack.IsChecked Then GetExec = True : Exit Function
    End Function

    ''' <summary>
    ''' Uses this control's Tag as the RID and returns the highest SEQ plus 10, so a maximum of 30
    ''' gives 40. It returns 10 when there are no rows or the maximum is null, and 0 if the query
    ''' fails.
    ''' </summary>
    Private Function GetFormulaSeq() As Integer
        GetFormulaSeq = 0
        ClearCmdB()
        CmdB.CommandText = "SELECT MAX(SEQ) FROM SYS_FORMULA WHERE RID='" & Replace(CStr(Tag), "'", "''") & "'"
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        Dim Result As DbCommandExecuteResult = CmdB.Execute()
        If Result.ErrMsg = "" Then
            If Result.ReaderResult.Rows.Count = 0 OrElse Result.ReaderResult.Rows(0)(0) Is Nothing OrElse IsDBNull(Result.ReaderResult.Rows(0)(0)) Then
                GetFormulaSeq = 10
            Else
                GetFormulaSeq = Result.ReaderResult.Rows(0)(0) + 10
            End If
        End If
        Result.ReaderResult = Nothing
        GC.Collect()
    End Function
    ''' <summary>
    ''' Runs GenerateSQL(True) only when the integer answer equals MessageBoxResult.Yes.
    ''' </summary>
    Private Sub YNG(Type As Integer)
        If Type = MessageBoxResult.Yes Then
            GenerateSQL(True)
        End If
    End Sub
End Class
