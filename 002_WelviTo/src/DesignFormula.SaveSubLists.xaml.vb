' Each method rewrites one child table of the formula identified by T_Name.Tag. It clears the
' shared CmdB with ClearCmdB, queues a DELETE of every row with that FID, then queues one INSERT
' per qualifying list or grid row, and runs the whole batch as one transaction-type execution.
' Every INSERT takes FID from T_Name.Tag, and all but the table-list insert also take RID from the
' control's own Tag. A non-empty ErrMsg is shown with a per-method error code and turns into
' False. SaveTQList, SaveHXList and SaveCDList all delete and insert in SYS_FORMULA_FILL for the
' same FID, so the last one called decides which rows remain.
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports Microsoft.Win32
Imports System.Windows.Controls
Imports C1.WPF

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' 保存表结构
    ''' </summary>
    ''' <returns></returns>
    Private Function SaveTableList() As Boolean
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        Dim TS As TransactionItem
        TS = New TransactionItem
        TS.CommandText = "DELETE FROM SYS_FORMULA_TABLE WHERE FID=@FID"
        ' Appending "" turns a Nothing Tag into an empty string for the DELETE. The INSERTs below
        ' pass T_Name.Tag as it is.
        TS.Parameters.AddWithValue("@FID", T_Name.Tag & "")
        TS.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(TS)
        ' The loop runs from 1 to Count and indexes with n - 1. An empty ListHas leaves only the
        ' DELETE in the batch, which removes every table row for the formula.
        For n = 1 To ListHas.Items.Count
            TS = New TransactionItem
            TS.Parameters.Clear()
            TS.CommandText = "INSERT INTO SYS_FORMULA_TABLE(FID,TABLEALIAS,TABLENAME) VALUES(@FID,@TABLEALIAS,@TABLENAME)"
            TS.Parameters.AddWithValue("@FID", T_Name.Tag)
            ' Items are read late-bound: an item's Content is stored as the alias and its Tag as
            ' the real table name.
            TS.Parameters.AddWithValue("@TABLEALIAS", ListHas.Items.Item(n - 1).CONTENT)
            TS.Parameters.AddWithValue("@TABLENAME", ListHas.Items.Item(n - 1).TAG)
            TS.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(TS)
        Next
        ' The DELETE and all INSERTs go through the single Execute call. Success or failure is
        ' read only from r.ErrMsg.
        Dim r As DbCommandExecuteResult = CmdB.Execute
        If r.ErrMsg <> "" Then
            ' The error code is appended to the MsgT3 caption, so a failure here can be told apart
            ' from the other save methods.
            C1.WPF.C1MessageBox.Show(r.ErrMsg, MsgT3 + "E4037", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' 保存取值项目
    ''' </summary>
    ''' <returns></returns>
    Private Function SaveFillList() As Boolean
        Dim List As New Collection
        Dim TS As TransactionItem
        ' SaveType must succeed before anything else runs. If it fails, the list tables are not
        ' touched.
        If SaveType() = False Then
            Return False
        End If
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        TS = New TransactionItem
        TS.CommandText = "DELETE FROM SYS_FORMULA_LIST WHERE FID=@FID"
        TS.Parameters.AddWithValue("@FID", T_Name.Tag & "")
        TS.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(TS)
        ' This duplicate check finishes before any INSERT is queued, so a clash stops the save
        ' before Execute. SaveType has already run by then.
        For n = 1 To F.Rows.Count
            Dim mb As String = F.Rows(n - 1)("SOURCEALIAS").ToString.Trim
            If mb <> "" Then
                ' Each non-blank trimmed alias is counted across all rows. With aliases "A", " A "
                ' and "B", row 0 trims to "A" and matches twice, so row 0 is selected and the
                ' warning is shown. Blank aliases never count as duplicates.
                If F.Rows.Where(Function(d As DataRow) d("SOURCEALIAS").ToString.Trim = mb).Count > 1 Then
                    ListGrid.SelectedIndex = n - 1
                    C1.WPF.C1MessageBox.Show("显示别名不能重复！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                    Return False
                End If
            End If
        Next
        For n = 1 To F.Rows.Count
            ' The row is written only when its trimmed SOURCE is non-blank. A DBNull value is not
            ' Nothing, but its ToString gives "", so such a row is skipped.
            If F.Rows(n - 1)("SOURCE") IsNot Nothing And F.Rows(n - 1)("FILLFIELD") IsNot Nothing And F.Rows(n - 1)("SOURCEALIAS") IsNot Nothing AndAlso F.Rows(n - 1)("SOURCE").ToString.Trim <> "" Then
                TS = New TransactionItem
                TS.Parameters.Clear()
                TS.CommandText = "INSERT INTO SYS_FORMULA_LIST(RID,FID,SOURCE,SOURCEALIAS,ORDERBY,FILLFIELD,CHAGEFIELD,HIDEFIELD,DEFAULTRETURN,ISBOOL,ISIMAGE,FIELDFORMAT) VALUES(@RID,@FID,@SOURCE,@SOURCEALIAS,@ORDERBY,@FILLFIELD,@CHAGEFIELD,@HIDEFIELD,@DEFAULTRETURN,@ISBOOL,@ISIMAGE,@FIELDFORMAT)"
                TS.Parameters.AddWithValue("@RID", Tag)
                TS.Parameters.AddWithValue("@FID", T_Name.Tag)
                TS.Parameters.AddWithValue("@SOURCE", F.Rows(n - 1)("SOURCE").ToString.Trim)
                TS.Parameters.AddWithValue("@SOURCEALIAS", F.Rows(n - 1)("SOURCEALIAS").ToString.Trim)
                TS.Parameters.AddWithValue("@FILLFIELD", F.Rows(n - 1)("FILLFIELD").ToString.Trim)
                ' These columns are passed as raw cell values, not trimmed strings, so a DBNull
                ' cell goes to the parameter as DBNull.
                TS.Parameters.AddWithValue("@CHAGEFIELD", F.Rows(n - 1)("CHAGEFIELD"))
                TS.Parameters.AddWithValue("@HIDEFIELD", F.Rows(n - 1)("HIDEFIELD"))
                TS.Parameters.AddWithValue("@DEFAULTRETURN", F.Rows(n - 1)("DEFAULTRETURN"))
                TS.Parameters.AddWithValue("@ISBOOL", F.Rows(n - 1)("ISBOOL"))
                TS.Parameters.AddWithValue("@ISIMAGE", F.Rows(n - 1)("ISIMAGE"))
                TS.Parameters.AddWithValue("@FIELDFORMAT", F.Rows(n - 1)("FIELDFORMAT"))
                ' The grid column SORTTYPE is stored in the ORDERBY column as text.
                TS.Parameters.AddWithValue("@ORDERBY", F.Rows(n - 1)("SORTTYPE").ToString)
                TS.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(TS)
            End If
        Next
        Dim r As DbCommandExecuteResult = CmdB.Execute
        If r.ErrMsg <> "" Then
            C1.WPF.C1MessageBox.Show(r.ErrMsg, MsgT3 + "E4038", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' 保存条件
    ''' </summary>
    ''' <returns></returns>
    Private Function SaveTQList() As Boolean
        Dim List As New Collection
        Dim TS As TransactionItem
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        TS = New TransactionItem
        TS.CommandText = "DELETE FROM SYS_FORMULA_FILL WHERE FID=@FID"
        TS.Parameters.AddWithValue("@FID", T_Name.Tag & "")
        TS.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(TS)
        ' Grid columns map to table columns as SOURCEFIELD to SOURCEALIAS, FIELDNAME to FILLFIELD,
        ' FIELDALIAS to FILLALIAS, FIELDLOCK to ISLOCK and SORTTYPE to ORDERBY. Rows with a blank
        ' SOURCEFIELD are skipped.
        For n = 1 To TQ.Rows.Count
            If TQ.Rows(n - 1)("SOURCEFIELD") IsNot Nothing AndAlso TQ.Rows(n - 1)("SOURCEFIELD").ToString.Trim <> "" Then
                TS = New TransactionItem
                TS.Parameters.Clear()
                ' Only the statement text depends on VerID. The parameters added below are the
                ' same for both databases.
                If VerID = LicVer.Sqlite Then
                    TS.CommandText = "INSERT INTO SYS_FORMULA_FILL(ID,RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) VALUES((SELECT CASE WHEN MAX(ID) IS NULL THEN 1 ELSE MAX(ID) +1 END FROM SYS_FORMULA_FILL),@RID,@FID,@SOURCEALIAS,@FILLTYPE,@FILLFIELD,@FILLALIAS,@ISLOCK,@ORDERBY)"
                ElseIf VerID = LicVer.Sqlserver Then
                    TS.CommandText = "INSERT INTO SYS_FORMULA_FILL(RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) VALUES(@RID,@FID,@SOURCEALIAS,@FILLTYPE,@FILLFIELD,@FILLALIAS,@ISLOCK,@ORDERBY)"
                End If
                TS.Parameters.AddWithValue("@RID", Tag)
                TS.Parameters.AddWithValue("@FID", T_Name.Tag)
                TS.Parameters.AddWithValue("@SOURCEALIAS", TQ.Rows(n - 1)("SOURCEFIELD").ToString.Trim)
                ' FILLTYPE comes from the grid here, while the HX-based methods write a fixed 0.
                TS.Parameters.AddWithValue("@FILLTYPE", TQ.Rows(n - 1)("FILLTYPE").ToString)
                TS.Parameters.AddWithValue("@FILLFIELD", TQ.Rows(n - 1)("FIELDNAME").ToString)
                TS.Parameters.AddWithValue("@FILLALIAS", TQ.Rows(n - 1)("FIELDALIAS").ToString)
                TS.Parameters.AddWithValue("@ISLOCK", TQ.Rows(n - 1)("FIELDLOCK"))
                TS.Parameters.AddWithValue("@ORDERBY", TQ.Rows(n - 1)("SORTTYPE"))
                TS.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(TS)
            End If
        Next
        Dim r As DbCommandExecuteResult = CmdB.Execute
        If r.ErrMsg <> "" Then
            C1.WPF.C1MessageBox.Show(r.ErrMsg, MsgT3 + "E4039", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' 保存回写
    ''' </summary>
    ''' <returns></returns>
    Private Function SaveHXList() As Boolean
        ' A missing HX grid counts as success, and no DELETE runs, so the existing
        ' SYS_FORMULA_FILL rows for this formula stay as they were.
        If HX Is Nothing Then
            '回写为空，不保存
            Return True
        End If
        Dim List As New Collection
        Dim TS As TransactionItem
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        TS = New TransactionItem
        ' The DELETE still runs when HX has no qualifying rows, which leaves no fill rows for this
        ' FID.
        TS.CommandText = "DELETE FROM SYS_FORMULA_FILL WHERE FID=@FID"
        TS.Parameters.AddWithValue("@FID", T_Name.Tag & "")
        TS.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(TS)
        For n = 1 To HX.Rows.Count
            If HX.Rows(n - 1)("SOURCEFIELD") IsNot Nothing AndAlso HX.Rows(n - 1)("SOURCEFIELD").ToString.Trim <> "" Then
                TS = New TransactionItem
                TS.Parameters.Clear()
                ' On SQLite, the ID is computed per insert as the inserts run in turn. With MAX(ID) = 7,
                ' rows get 8, 9 and so on; an empty table starts at 1. The SQL Server statement leaves
                ' ID out of the column list.
                If VerID = LicVer.Sqlite Then
                    TS.CommandText = "INSERT INTO SYS_FORMULA_FILL(ID,RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) VALUES((SELECT CASE WHEN MAX(ID) IS NULL THEN 1 ELSE MAX(ID) +1 END FROM SYS_FORMULA_FILL),@RID,@FID,@SOURCEALIAS,@FILLTYPE,@FILLFIELD,@FILLALIAS,@ISLOCK,@ORDERBY)"
                ElseIf VerID = LicVer.Sqlserver Then
                    TS.CommandText = "INSERT INTO SYS_FORMULA_FILL(RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) VALUES(@RID,@FID,@SOURCEALIAS,@FILLTYPE,@FILLFIELD,@FILLALIAS,@ISLOCK,@ORDERBY)"
                End If
                TS.Parameters.AddWithValue("@RID", Tag)
                TS.Parameters.AddWithValue("@FID", T_Name.Tag)
                TS.Parameters.AddWithValue("@SOURCEALIAS", HX.Rows(n - 1)("SOURCEFIELD").ToString.Trim)
                ' FILLTYPE, ISLOCK and ORDERBY are fixed at 0 for every row, so only the source
                ' alias, field name and field alias come from the grid.
                TS.Parameters.AddWithValue("@FILLTYPE", 0)
                ' FIELDNAME and FIELDALIAS are passed without trimming here, while SOURCEFIELD is
                ' trimmed.
                TS.Parameters.AddWithValue("@FILLFIELD", HX.Rows(n - 1)("FIELDNAME").ToString)
                TS.Parameters.AddWithValue("@FILLALIAS", HX.Rows(n - 1)("FIELDALIAS").ToString)
                TS.Parameters.AddWithValue("@ISLOCK", 0)
                TS.Parameters.AddWithValue("@ORDERBY", 0)
                TS.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(TS)
            End If
        Next
        Dim r As DbCommandExecuteResult = CmdB.Execute
        If r.ErrMsg <> "" Then
            C1.WPF.C1MessageBox.Show(r.ErrMsg, MsgT3 + "E4040", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' 保存存储方式
    ''' </summary>
    ''' <returns></returns>
    Private Function SaveCDList() As Boolean
        ' As in SaveHXList, a Nothing HX returns True without clearing or writing anything.
        If HX Is Nothing Then
            '回写为空，不保存
            Return True
        End If
        Dim List As New Collection
        Dim TS As TransactionItem
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        TS = New TransactionItem
        TS.CommandText = "DELETE FROM SYS_FORMULA_FILL WHERE FID=@FID"
        TS.Parameters.AddWithValue("@FID", T_Name.Tag & "")
        TS.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(TS)
        ' The rows come from the same HX grid as SaveHXList, with the same skip rule for a blank
        ' SOURCEFIELD.
        For n = 1 To HX.Rows.Count
            If HX.Rows(n - 1)("SOURCEFIELD") IsNot Nothing AndAlso HX.Rows(n - 1)("SOURCEFIELD").ToString.Trim <> "" Then
                TS = New TransactionItem
                TS.Parameters.Clear()
                ' One statement is used whatever VerID is. ID is left out of the column list, so
                ' this method never computes it.
                TS.CommandText = "INSERT INTO SYS_FORMULA_FILL(RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) VALUES(@RID,@FID,@SOURCEALIAS,@FILLTYPE,@FILLFIELD,@FILLALIAS,@ISLOCK,@ORDERBY)"
                TS.Parameters.AddWithValue("@RID", Tag)
                TS.Parameters.AddWithValue("@FID", T_Name.Tag)
                TS.Parameters.AddWithValue("@SOURCEALIAS", HX.Rows(n - 1)("SOURCEFIELD").ToString.Trim)
                TS.Parameters.AddWithValue("@FILLTYPE", 0)
                ' Unlike SaveHXList, FIELDNAME and FIELDALIAS are trimmed before they are stored.
                TS.Parameters.AddWithValue("@FILLFIELD", HX.Rows(n - 1)("FIELDNAME").ToString.Trim)
                TS.Parameters.AddWithValue("@FILLALIAS", HX.Rows(n - 1)("FIELDALIAS").ToString.Trim)
                TS.Parameters.AddWithValue("@ISLOCK", 0)
                TS.Parameters.AddWithValue("@ORDERBY", 0)
                TS.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(TS)
            End If
        Next
        Dim r As DbCommandExecuteResult = CmdB.Execute
        If r.ErrMsg <> "" Then
            ' E4041 marks a failure in this method, as E4040 marks one in SaveHXList.
            C1.WPF.C1MessageBox.Show(r.ErrMsg, MsgT3 + "E4041", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If
    End Function
End Class
