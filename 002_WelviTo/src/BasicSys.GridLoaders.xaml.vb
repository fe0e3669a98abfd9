' These procedures fill the page's grids by building an SQL text, running it through CmdB as a
' reader and binding the returned rows. Each loader first calls ClearCmdB, so CmdB is shared state
' that only one query uses at a time. LoadGroup, LoadDataType and LoadUsers create their grid
' columns from the result schema on the first load only, then only rebind rows later. Failures
' show a warning with MsgT3 and a per-loader code, and most loaders drop the reader result and
' call GC.Collect afterwards.
Imports System.Windows
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports C1.WPF.DataGrid

Partial Public Class BasicSys
    Inherits System.Windows.Controls.Page

    Private Sub LoadGroup(GID As String)
        Try
            Call ClearCmdB()
            DataGroup.IsLoading = True
            ' Single quotes in GID are doubled so the value stays inside the quoted literal: a'b
            ' becomes 'a''b'. Rows come back in GROUPNUMBER order.
            CmdB.CommandText = "SELECT PID,ICO,ADDUID,GROUPNUMBER,GROUPNAME,ISEXPANDED,ISMODULE,REMARK,MAXID,GID  FROM SYS_GROUP WHERE PID='" & Replace(GID, "'", "''") & "' ORDER BY GROUPNUMBER"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CRe As DbCommandExecuteResult = CmdB.Execute
            If CRe.ErrMsg = "" Then
                ' ItemsSource is reset only on success, so after a query error the grid keeps
                ' showing the previous rows.
                DataGroup.ItemsSource = Nothing
                ' Columns are built only while the grid has none, so later calls reuse them.
                ' Changing the SELECT list therefore affects only a grid that has no columns yet.
                If DataGroup.Columns.Count = 0 Then
                    ' The loop runs 1 to Count and reads index I - 1, which covers every
                    ' zero-based column exactly once.
                    For I As Integer = 1 To CRe.ReaderResult.Columns.Count
                        If CRe.ReaderResult.Columns(I - 1).ColumnName = "ISEXPANDED" Or CRe.ReaderResult.Columns(I - 1).ColumnName = "ISMODULE" Then
                            Dim CKB As New DataGridCheckBoxColumn()
                            CKB.Header = CRe.ReaderResult.Columns(I - 1).ColumnName
                            CKB.CanUserSort = True
                            CKB.IsReadOnly = True
                            ' The binding is built from the raw column name before the header is
                            ' translated below. Reversing the order would bind to the display text
                            ' and leave the cells empty.
                            CKB.Binding = New System.Windows.Data.Binding("[" + CKB.Header.ToString + "]")
                            CKB.CellContentStyle = TryCast(Me.Resources("CheckBoxStyle"), System.Windows.Style)
                            ' ISMODULE stays visible only when VerID is 3. Of the ten selected
                            ' columns, PID, ICO, ADDUID and GID are always collapsed, so six are
                            ' visible when VerID is 3 and five otherwise.
                            If VerID <> 3 And CKB.Header = "ISMODULE" Then CKB.Visibility = Visibility.Collapsed
                            If CKB.Header = "ISEXPANDED" Then
                                CKB.Header = "不展开"
                            ElseIf CKB.Header = "ISMODULE" Then
                                CKB.Header = "作为模块"
                            End If
                            DataGroup.Columns.Add(CKB)
                        Else
                            Dim Carm As New DataGridTextColumn()
                            Carm.Header = CRe.ReaderResult.Columns(I - 1).ColumnName
                            Carm.CanUserSort = True
                            Carm.IsReadOnly = True
                            Carm.Binding = New System.Windows.Data.Binding("[" + Carm.Header.ToString + "]")
                            ' These four columns are still bound but collapsed, so their values
                            ' stay in each row for other code while the user does not see them.
                            If Carm.Header = "GID" Or Carm.Header = "PID" Or Carm.Header = "ICO" Or Carm.Header = "ADDUID" Then
                                Carm.Visibility = Visibility.Collapsed
                            End If
                            If Carm.Header = "GROUPNUMBER" Then
                                Carm.Header = "分组编号"
                            ElseIf Carm.Header = "GROUPNAME" Then
                                Carm.Header = "分组名称"
                            ElseIf Carm.Header = "REMARK" Then
                                Carm.Header = "备注"
                            ElseIf Carm.Header = "MAXID" Then
                                Carm.Header = "最大号"
                            End If
                            DataGroup.Columns.Add(Carm)
                        End If
                    Next
                End If
                ' Rows are bound only after the columns exist, so the grid does not generate its
                ' own columns from the row data.
                DataGroup.ItemsSource = CRe.ReaderResult.Rows
                DataGroup.IsLoading = False
            Else
                DataGroup.IsLoading = False
                C1MessageBox.Show(CRe.ErrMsg, MsgT3 & "E1010", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
            ' The reader result is released and a collection is forced once the rows are bound.
            ' This happens on both the success and the error path.
            CRe.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            DataGroup.IsLoading = False
            C1MessageBox.Show(ex.Message, MsgT3 & "E1011", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LoadAutoID()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT AID,NAME,IDSET,IDDATE,IDLEN,IDMAX,ISAGAIN,ADDUID FROM SYS_AUTOID ORDER BY SEQ ASC"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CRe As DbCommandExecuteResult = CmdB.Execute
            If CRe.ErrMsg = "" Then
                ' DataAgain is emptied as well, because LoadAgainID fills it for a single AID.
                ' Otherwise rows for a previously chosen AID would stay on screen beside the
                ' reloaded list.
                DataAgain.ItemsSource = Nothing
                DataAutoID.ItemsSource = Nothing
                DataAutoID.ItemsSource = CRe.ReaderResult.Rows
            Else
                C1MessageBox.Show(CRe.ErrMsg, MsgT3 & "E1014", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
            CRe.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1015", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LoadAgainID(AID As String)
        Try
            Call ClearCmdB()
            ' This lists every AGAINID row for one AID, with its lock flag, in no particular
            ' order.
            CmdB.CommandText = "SELECT AGAINID,ISLOCK FROM SYS_AGAINID WHERE AID='" & Replace(AID, "'", "''") & "'"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CRe As DbCommandExecuteResult = CmdB.Execute
            ' The grid is emptied before the result is checked. If the query fails, DataAgain
            ' stays empty and no message is shown, unlike the other loaders.
            DataAgain.ItemsSource = Nothing
            If CRe.ErrMsg = "" Then
                DataAgain.ItemsSource = CRe.ReaderResult.Rows
            End If
            CRe.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1016", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LoadDataType()
        Try
            ' The edit fields are cleared, including the Tag on T_DataTypeName, so no previously
            ' picked data type stays selected after the reload.
            T_DataTypeName.Tag = ""
            T_DataTypeName.Text = ""
            T_KeyWord.Text = ""
            Call ClearCmdB()
            CmdB.CommandText = "SELECT ID,DATATYPE,KEYWORD FROM SYS_DATATYPE ORDER BY ID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CRe As DbCommandExecuteResult = CmdB.Execute
            ' The grid is emptied before the error check, so a failed load leaves it blank.
            DataDataType.ItemsSource = Nothing
            If CRe.ErrMsg = "" Then
                If DataDataType.Columns.Count = 0 Then
                    For I As Integer = 1 To CRe.ReaderResult.Columns.Count
                        ' Unlike LoadGroup, these columns are not marked read-only.
                        Dim Carm As New DataGridTextColumn()
                        Carm.Header = CRe.ReaderResult.Columns(I - 1).ColumnName
                        Carm.CanUserSort = True
                        Carm.Binding = New System.Windows.Data.Binding("[" + Carm.Header.ToString + "]")
                        If Carm.Header = "ID" Then
                            Carm.Visibility = Visibility.Collapsed
                        ElseIf Carm.Header = "DATATYPE" Then
                            Carm.Header = "数据类型"
                        ElseIf Carm.Header = "KEYWORD" Then
                            Carm.Header = "匹配关键字"
                        End If
                        DataDataType.Columns.Add(Carm)
                    Next
                End If
                DataDataType.ItemsSource = CRe.ReaderResult.Rows
            Else
                C1MessageBox.Show(CRe.ErrMsg, MsgT3 & "E1012", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
            CRe.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1013", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LoadDataLog(Type As Integer)
        Call ClearCmdB()
        ' Type narrows the log by the date given by GetDateTimeFormat. 1 matches the same year,
        ' month and day, 2 the same year and month, 3 the same year, and 4 adds no filter. Every
        ' choice sorts the newest entries first.
        If Type = 1 Then
            SQL = "Select LID,COMPUTERNAME,USERNAME,LOGTYPE,LOGDATE,LOGDETAIL from SYS_LOG Where YEAR(LOGDATE) = YEAR(" & GetDateTimeFormat() & ") And MONTH(LOGDATE)=MONTH(" & GetDateTimeFormat() & ") And DAY(LOGDATE)=DAY(" & GetDateTimeFormat() & ") Order By LOGDATE Desc"
        ElseIf Type = 2 Then
            SQL = "Select LID,COMPUTERNAME,USERNAME,LOGTYPE,LOGDATE,LOGDETAIL from SYS_LOG Where YEAR(LOGDATE) = YEAR(" & GetDateTimeFormat() & ") And MONTH(LOGDATE)=MONTH(" & GetDateTimeFormat() & ") Order By LOGDATE Desc"
        ElseIf Type = 3 Then
            SQL = "Select LID,COMPUTERNAME,USERNAME,LOGTYPE,LOGDATE,LOGDETAIL from SYS_LOG Where YEAR(LOGDATE) = YEAR(" & GetDateTimeFormat() & ")  Order By LOGDATE Desc"
        ElseIf Type = 4 Then
            SQL = "Select LID,COMPUTERNAME,USERNAME,LOGTYPE,LOGDATE,LOGDETAIL from SYS_LOG Order By LOGDATE Desc"
        End If
        ' The finished text is passed through GetYMD before it is run.
        CmdB.CommandText = GetYMD(SQL)
        CmdB.ExecuteType = DbExecuteType.Reader
        ' This is the only place where DataLog is checked for Nothing. The lines that follow use
        ' it directly.
        If Not DataLog Is Nothing Then DataLog.IsLoading = True
        Try
            Dim CRe As DbCommandExecuteResult = CmdB.Execute
            DataLog.ItemsSource = Nothing
            If CRe.ErrMsg = "" Then
                If Ds.Tables.IndexOf("SYS_LOG") <> -1 Then Ds.Tables.Remove("SYS_LOG")
                ' The reader table is renamed SYS_LOG so that the grid binds to it by that name on
                ' the next lines.
                CRe.ReaderResult.TableName = "SYS_LOG"
                Ds.Tables.Add(CRe.ReaderResult)
                DataLog.ItemsSource = Ds.Tables("SYS_LOG").Rows
                ' The count reads the rows of the table just loaded. For example, 37 matching rows
                ' show "共：37条日志。".
                T_Count.Text = "共：" & CRe.ReaderResult.Rows.Count.ToString & "条日志。"
                CRe.ReaderResult = Nothing
            Else
                C1MessageBox.Show(CRe.ErrMsg, MsgT3 & "E1021", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
            DataLog.IsLoading = False
            CRe.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            DataLog.IsLoading = False
            C1MessageBox.Show(ex.Message, MsgT3 & "E1022", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The message log (R_X): the e-mail and mobile messages queued in SYS_AGENT. Type 1 to 4 pick
    ''' the period as in LoadDataLog, by the task date SYS_FLOWDETAIL.SDATE that B_CLog_Click clears
    ''' them by; 4 is every message.
    ''' </summary>
    Private Sub LoadMsgLog(Type As Integer)
        Call ClearCmdB()
        ' Conditions are added cumulatively. Type 3 keeps only the year test, Type 2 adds the
        ' month, and Type 1 adds the day as well, giving three ANDed tests.
        Dim Period As String = "YEAR(SDATE) = YEAR(" & GetDateTimeFormat() & ")"
        If Type <= 2 Then Period &= " And MONTH(SDATE)=MONTH(" & GetDateTimeFormat() & ")"
        If Type = 1 Then Period &= " And DAY(SDATE)=DAY(" & GetDateTimeFormat() & ")"
        SQL = "SELECT ID,DEST,TYPE,SUBJECT,RETRY,STATUS,GENERATETIME,SENDTIME FROM SYS_AGENT"
        ' Messages are matched through FDID to the SYS_FLOWDETAIL rows in the period. A message
        ' whose FDID matches no such row is only listed by Type 4, which has no WHERE clause.
        If Type < 4 Then SQL &= " WHERE FDID IN(SELECT ID FROM SYS_FLOWDETAIL WHERE " & Period & ")"
        CmdB.CommandText = GetYMD(SQL & " ORDER BY GENERATETIME DESC")
        CmdB.ExecuteType = DbExecuteType.Reader
        MsgLog.IsLoading = True
        Try
            Dim CRe As DbCommandExecuteResult = CmdB.Execute
            MsgLog.ItemsSource = Nothing
            If CRe.ErrMsg = "" Then
                MsgLog.ItemsSource = CRe.ReaderResult.Rows
                T_Count.Text = "共：" & CRe.ReaderResult.Rows.Count.ToString & "条消息。"
            Else
                C1MessageBox.Show(CRe.ErrMsg, MsgT3 & "E1114", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
            ' Unlike the other loaders, this one leaves the reader result attached and does not
            ' force a collection.
            MsgLog.IsLoading = False
        Catch ex As Exception
            MsgLog.IsLoading = False
            ' The exception path reuses code E1114, so both failure kinds show the same code.
            C1MessageBox.Show(ex.Message, MsgT3 & "E1114", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LoadUsers()
        ' If the grid has not been created yet, the method does nothing.
        If DataUsers Is Nothing Then Exit Sub
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT UGID,ADDUID,SEQ,USERSNAME,USERSREMARK FROM SYS_USERS ORDER BY SEQ"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            DataUsers.IsLoading = True
            Dim CRe As DbCommandExecuteResult = CmdB.Execute
            DataUsers.ItemsSource = Nothing
            If CRe.ErrMsg = "" Then
                If DataUsers.Columns.Count = 0 Then
                    For I As Integer = 1 To CRe.ReaderResult.Columns.Count
                        Dim Carm As New DataGridTextColumn()
                        Carm.Header = CRe.ReaderResult.Columns(I - 1).ColumnName
                        Carm.CanUserSort = True
                        Carm.Binding = New System.Windows.Data.Binding("[" + Carm.Header.ToString + "]")
                        If Carm.Header = "UGID" Or Carm.Header = "ADDUID" Then
                            Carm.Visibility = Visibility.Collapsed
                            ' Hidden columns get an empty filter path, and visible ones filter on
                            ' their bound field. This way user filtering, enabled below, only
                            ' works on the columns the user can see.
                            Carm.FilterMemberPath = ""
                        Else
                            Carm.FilterMemberPath = "[" + Carm.Header.ToString + "]"
                        End If
                        If Carm.Header = "SEQ" Then
                            Carm.Header = "排序编号"
                        ElseIf Carm.Header = "USERSNAME" Then
                            Carm.Header = "用户组"
                        ElseIf Carm.Header = "USERSREMARK" Then
                            Carm.Header = "备注"
                        End If
                        DataUsers.Columns.Add(Carm)
                    Next
                End If
                ' Loading is switched off and filtering turned on before the rows are bound.
                DataUsers.IsLoading = False
                DataUsers.CanUserFilter = True
                DataUsers.ItemsSource = CRe.ReaderResult.Rows
            Else
                DataUsers.IsLoading = False
                C1MessageBox.Show(CRe.ErrMsg, MsgT3 & "E1105", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
            CRe.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            DataUsers.IsLoading = False
            C1MessageBox.Show(ex.Message, MsgT3 & "E1106", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LoadOnline()
        Try
            Call ClearCmdB()
            ' The purge removes desktop sessions (TYPE=1) whose LASTTIME is more than five minutes
            ' older than the current time expression. A LASTTIME of 10:00 is removed at 10:06 but
            ' kept at 10:05, because the difference must exceed 5. Other session types are not
            ' purged here, and the purge result is not checked.
            CmdB.CommandText = "DELETE FROM SYS_ONLINE WHERE DATEDIFF(MI,LASTTIME," & GetDateTimeFormat() & ") > 5 AND TYPE=1"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Execute()
            Call ClearCmdB()
            ' The CASE turns TYPE 1, 2 and 3 into display labels. Any other TYPE value yields NULL
            ' in that column.
            CmdB.CommandText = "SELECT ID,UUID,COMPUTERNAME,USERNAME,LOGINDATE,CASE WHEN TYPE=1 THEN '电脑端' WHEN TYPE=2 THEN '移动端' WHEN TYPE=3 THEN 'WebApp' END AS TYPE  FROM SYS_ONLINE  ORDER BY LOGINDATE DESC"
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CRe As DbCommandExecuteResult = CmdB.Execute
            DataOnline.ItemsSource = Nothing
            If CRe.ErrMsg = "" Then
                DataOnline.ItemsSource = CRe.ReaderResult.Rows
                ' The count is taken after the purge, so sessions removed a moment earlier are not
                ' included.
                T_OnlineCount.Text = "共：" & CRe.ReaderResult.Rows.Count.ToString & " 人在线"
                CRe.ReaderResult = Nothing
            Else
                C1MessageBox.Show(CRe.ErrMsg, MsgT3 & "E1017", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
            CRe.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1018", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
        ' This collection also runs after a caught exception, so memory is reclaimed even when the
        ' try block stops early.
        GC.Collect()
    End Sub

End Class
