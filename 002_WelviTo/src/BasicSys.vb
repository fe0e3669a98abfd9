' Maintenance page handlers that drop online-user records, clear log or agent rows by period,
' delete backup records and auto-numbers, and purge temporary tables. Every handler drives the
' shared command object CmdB in the same order: ClearCmdB, then CommandText, CommandType and
' ExecuteType, then Execute. Success is judged only by an empty ErrMsg on the result, after which
' the matching list is reloaded; otherwise the message is shown with a code such as E1047. Values
' from selected rows or text boxes are placed into SQL text with single quotes doubled.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite
Partial Public Class BasicSys
    Inherits Page

    Friend WithEvents R_L As RadioButton
    Friend WithEvents R_D As RadioButton
    Friend WithEvents R_M As RadioButton
    Friend WithEvents R_Y As RadioButton
    Friend WithEvents R_A As RadioButton
    Friend WithEvents DataOnline As C1DataGrid
    Friend WithEvents DataBackup As C1DataGrid
    Friend WithEvents TB_ID As TextBox
    Friend WithEvents TcN_Main As TabItem

#Region "在线用户"
    ''' <summary>
    ''' Builds a quoted IN list from the selected grid rows, where each ID leaves a trailing comma
    ''' that the constant '0' closes. Selecting IDs a and b gives IN('a','b','0'), and an empty
    ''' selection gives IN('0').
    ''' </summary>
    Private Sub BB_UnOnline_Click(sender As Object, e As RoutedEventArgs)
        Dim ids As String = ""
        For i = 1 To Me.DataOnline.SelectedItems.Count
            ids = ids + "'" & Me.DataOnline.SelectedItems(i - 1).Item("ID").ToString.Replace("'", "''") & "',"
        Next
        ClearCmdB()
        CmdB.CommandText = "DELETE FROM SYS_ONLINE WHERE ID IN(" + ids + "'0')"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim re As DbCommandExecuteResult = CmdB.Execute
        If re.ErrMsg = "" Then
            LoadOnline()
        Else
            C1MessageBox.Show(re.ErrMsg, MsgT3 + "E1047", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub
#End Region
#Region "清除日志"
    Private Sub B_CLog_Click(sender As Object, e As RoutedEventArgs)
        ClearCmdB()
        ' Scope radios pick the period: R_D matches year, month and day, R_M matches year and
        ' month, R_Y matches the year, and R_A removes everything, each compared against the
        ' expression GetDateTimeFormat returns. R_L chooses SYS_LOG by LOGDATE; otherwise the
        ' SYS_AGENT rows are removed whose FDID belongs to a SYS_FLOWDETAIL row with a matching
        ' SDATE.
        If R_D.IsChecked = True Then
            If R_L.IsChecked = True Then
                CmdB.CommandText = "DELETE FROM SYS_LOG WHERE strftime('%Y',LOGDATE) = strftime('%Y'," + GetDateTimeFormat() + ") And strftime('%m',LOGDATE)=strftime('%m'," + GetDateTimeFormat() + ") And strftime('%d',LOGDATE)=strftime('%d'," + GetDateTimeFormat() + ")"
            Else
                CmdB.CommandText = "DELETE FROM SYS_AGENT WHERE FDID IN(SELECT ID FROM SYS_FLOWDETAIL WHERE strftime('%Y',SDATE) = strftime('%Y'," + GetDateTimeFormat() + ") And strftime('%m',SDATE)=strftime('%m'," + GetDateTimeFormat() + ") And strftime('%d',SDATE)=strftime('%d'," + GetDateTimeFormat() + "))"
            End If
        ElseIf R_M.IsChecked = True Then
            If R_L.IsChecked = True Then
                CmdB.CommandText = "DELETE FROM SYS_LOG WHERE strftime('%Y',LOGDATE) = strftime('%Y'," + GetDateTimeFormat() + ") And strftime('%m',LOGDATE)=strftime('%m'," + GetDateTimeFormat() + ")"
            Else
                CmdB.CommandText = "DELETE FROM SYS_AGENT WHERE FDID IN(SELECT ID FROM SYS_FLOWDETAIL WHERE strftime('%Y',SDATE) = strftime('%Y'," + GetDateTimeFormat() + ") And strftime('%m',SDATE)=strftime('%m'," + GetDateTimeFormat() + "))"
            End If
        ElseIf R_Y.IsChecked = True Then
            If R_L.IsChecked = True Then
                CmdB.CommandText = "DELETE FROM SYS_LOG WHERE strftime('%Y',LOGDATE) = strftime('%Y'," + GetDateTimeFormat() + ")"
            Else
                CmdB.CommandText = "DELETE FROM SYS_AGENT WHERE FDID IN(SELECT ID FROM SYS_FLOWDETAIL WHERE strftime('%Y',SDATE) = strftime('%Y'," + GetDateTimeFormat() + "))"
            End If
        ElseIf R_A.IsChecked = True Then
            If R_L.IsChecked = True Then
                CmdB.CommandText = "DELETE FROM SYS_LOG"
            Else
                CmdB.CommandText = "DELETE FROM SYS_AGENT"
            End If
        End If
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim re As DbCommandExecuteResult = CmdB.Execute
        If re.ErrMsg = "" Then
            ' Only the log view is refreshed, via LoadDataLog(1); clearing agent rows reloads
            ' nothing here.
            If R_L.IsChecked = True Then LoadDataLog(1)
            C1MessageBox.Show("清除数据完成！", MsgT1)
        Else
            C1MessageBox.Show(re.ErrMsg, MsgT3 + "E1026", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub
#End Region
#Region "数据备份"
    Private Sub BB_BackupD_Click(sender As Object, e As RoutedEventArgs)
        Try
            ClearCmdB()
            ' Runs as a transaction: one DELETE per selected backup row is queued in
            ' CmdB.Transaction, and CommandText is just given the value "A". Failures reported
            ' through ErrMsg show E1041, while exceptions thrown while building or running the
            ' batch show E1042.
            CmdB.CommandText = "A"
            For i = 1 To Me.DataBackup.SelectedItems.Count
                Dim ti As New TransactionItem
                ti.CommandText = "DELETE FROM SYS_BACKUP WHERE ID='" + Me.DataBackup.SelectedItems(i - 1).Item("ID").ToString.Replace("'", "''") + "'"
                ti.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(ti)
            Next
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Transaction
            Dim re As DbCommandExecuteResult = CmdB.Execute
            If re.ErrMsg = "" Then
                LoadBackup()
            Else
                C1MessageBox.Show(re.ErrMsg, MsgT3 + "E1041", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E1042", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub B_ClearTable_Click(sender As Object, e As RoutedEventArgs)
        ClearCmdB()
        ' The grid shows its loading state while the KBDelTempTable stored procedure runs, and
        ' both branches clear it so the grid is not left busy after an error.
        Me.DataBackup.IsLoading = True
        CmdB.CommandText = "KBDelTempTable"
        CmdB.CommandType = DbCommandType.StoredProcedure
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim re As DbCommandExecuteResult = CmdB.Execute
        If re.ErrMsg = "" Then
            Me.DataBackup.IsLoading = False
            C1MessageBox.Show("清理临时表完成！", MsgT1)
        Else
            Me.DataBackup.IsLoading = False
            C1MessageBox.Show(re.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
        ' The result is released and a full collection is forced once the procedure finishes.
        re = Nothing
        GC.Collect()
    End Sub
#End Region

#Region "编号管理"
    Private Sub BB_DelN_Click(sender As Object, e As RoutedEventArgs)
        ' The ID is read before the dialog opens, so the callback deletes the number that was
        ' shown in the confirmation text.
        Dim t As String = Me.TB_ID.Text
        C1MessageBox.Show("确定要删除编号：" + t + "？", MsgT2, C1MessageBoxButton.OKCancel, C1MessageBoxIcon.Question,
            Sub(Type As System.Windows.MessageBoxResult)
                If Type = System.Windows.MessageBoxResult.OK Then
                    ClearCmdB()
                    ' Both deletes, from SYS_AUTOID and SYS_AGAINID by the same AID, go in one
                    ' transaction. On success the deletion is logged, the TcN_Main tab is selected
                    ' and the number list is reloaded; cancelling the dialog does nothing.
                    CmdB.ExecuteType = DbExecuteType.Transaction
                    CmdB.CommandText = "A"
                    Dim ti As New TransactionItem
                    ti.CommandText = "DELETE FROM SYS_AUTOID WHERE AID='" + t.Replace("'", "''") + "'"
                    ti.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(ti)
                    Dim ti2 As New TransactionItem
                    ti2.CommandText = "DELETE FROM SYS_AGAINID WHERE AID='" + t.Replace("'", "''") + "'"
                    ti2.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(ti2)
                    Dim re As DbCommandExecuteResult = CmdB.Execute
                    If re.ErrMsg = "" Then
                        C1MessageBox.Show("删除自动编号完成！", MsgT1)
                        UserLog("删除编号", t)
                        Me.TcN_Main.IsSelected = True
                        LoadAutoID()
                    Else
                        C1MessageBox.Show(re.ErrMsg, MsgT3 + "E1057", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    End If
                End If
            End Sub)
    End Sub
#End Region

End Class
