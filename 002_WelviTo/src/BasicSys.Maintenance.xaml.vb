' Event handlers for a maintenance page that covers ID-number settings, keyword-matched data
' types, online users, operation and message logs, and database backup and restore. Most actions
' follow one pattern: check that a row is selected or the inputs are filled in, ask for
' confirmation through C1MessageBox, and on Yes hand over to a confirm handler or loader elsewhere
' in the partial class. The log radio buttons share one convention: R_L picks between DataLog and
' MsgLog, and R_D, R_M, R_Y and R_A choose the period value. Backup and restore all run through
' the shared CmdB command, and ClearCmdB resets it before each new statement.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data.Wpf.Sqlite
Imports C1.WPF.DataGrid
Imports C1.WPF

Partial Public Class BasicSys
    Inherits Page

    ''' <summary>
    ''' Handles a click on an image inside a DataAgain cell and deletes that row's void number after
    ''' confirmation through DeleteAgainIDConfirm. CType throws if the image's parent is some other
    ''' element, so the Nothing check only covers an image that has no parent.
    ''' </summary>
    Private Sub Image_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim dcp As DataGridCellPresenter = CType(CType(sender, Image).Parent, DataGridCellPresenter)
        If dcp IsNot Nothing Then
            ' The row is selected before asking, so when the confirmation callback runs later, the
            ' grid's selection is the clicked row.
            DataAgain.SelectedIndex = dcp.Row.Index
            ' Refusal needs all three conditions at once: UUID is not the fixed value, T_IDSet.Tag
            ' differs from UUID, and B_ID_Refresh.Tag is set. For example, while B_ID_Refresh.Tag
            ' is Nothing, every user gets the confirmation.
            If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_IDSet.Tag <> UUID And B_ID_Refresh.Tag IsNot Nothing Then
                C1MessageBox.Show("没有权限删除废号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            C1MessageBox.Show("是否删除此废号？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf DeleteAgainIDConfirm)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the delete image, with the same permission test, but the answer goes to
    ''' UnlockAgainIDConfirm to unlock the row's void number.
    ''' </summary>
    Private Sub Image_MouseLeftButtonDown_1(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim dcp As DataGridCellPresenter = CType(CType(sender, Image).Parent, DataGridCellPresenter)
        If dcp IsNot Nothing Then
            DataAgain.SelectedIndex = dcp.Row.Index
            If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_IDSet.Tag <> UUID And B_ID_Refresh.Tag IsNot Nothing Then
                C1MessageBox.Show("没有权限解锁废号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            C1MessageBox.Show("是否解锁此废号？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf UnlockAgainIDConfirm)
        End If
    End Sub


    ''' <summary>
    ''' This handler and the three below it for T_IDDate, T_IDLen and T_IDMax all call SetExample,
    ''' so the sample ID is rebuilt whenever any one of the four settings changes.
    ''' </summary>
    Private Sub T_IDSet_TextChanged(sender As Object, e As TextChangedEventArgs) Handles T_IDSet.TextChanged
        SetExample()
    End Sub


    Private Sub T_IDDate_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles T_IDDate.SelectedItemChanged
        SetExample()
    End Sub


    Private Sub T_IDLen_ValueChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Double)) Handles T_IDLen.ValueChanged
        SetExample()
    End Sub


    Private Sub T_IDMax_ValueChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Double)) Handles T_IDMax.ValueChanged
        SetExample()
    End Sub


    Private Sub B_Type_Edit_Click(sender As Object, e As RoutedEventArgs) Handles B_Type_Edit.Click
        ' T_DataTypeName.Tag holds the ID of the row picked in DataDataType; an empty Tag means no
        ' row has been picked yet.
        If T_DataTypeName.Tag = "" Then
            C1MessageBox.Show("请选择需要修改的记录！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' The Try covers only showing the question; the save itself runs later in
        ' SaveDataTypeConfirm, outside this handler.
        Try
            C1MessageBox.Show("是否要修改匹配关键字信息？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf SaveDataTypeConfirm)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1037", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub B_Type_Refresh_Click(sender As Object, e As RoutedEventArgs) Handles B_Type_Refresh.Click
        LoadDataType()
    End Sub


    Private Sub DataDataType_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs) Handles DataDataType.SelectionChanged
        Try
            ' Copies ID, DATATYPE and KEYWORD from the first newly selected row, and the ID goes
            ' into Tag for B_Type_Edit. Any exception while reading is swallowed, so fields set
            ' before the failing step hold new values and the rest keep their old ones.
            T_DataTypeName.Tag = e.AddedRanges.Rows(0).DataItem("ID").ToString
            T_DataTypeName.Text = e.AddedRanges.Rows(0).DataItem("DATATYPE").ToString
            T_KeyWord.Text = ""
            T_KeyWord.Text = e.AddedRanges.Rows(0).DataItem("KEYWORD").ToString
        Catch ex As Exception

        End Try
    End Sub


    Private Sub B_Online_Refresh_Click(sender As Object, e As RoutedEventArgs) Handles B_Online_Refresh.Click
        LoadOnline()
    End Sub


    Private Sub B_Online_Stop_Click(sender As Object, e As RoutedEventArgs) Handles B_Online_Stop.Click
        If DataOnline.SelectedItem Is Nothing Then
            C1MessageBox.Show("没有选择需要终止的在线用户！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The lambda captures sender and e and passes them to BB_UnOnline_Click only on Yes;
            ' any other answer does nothing.
            C1MessageBox.Show("是否终止选中的在线用户？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(r As MessageBoxResult) If r = MessageBoxResult.Yes Then BB_UnOnline_Click(sender, e))
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1048", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DataOnline_LoadedRowHeaderPresenter(ByVal sender As Object, ByVal e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles DataOnline.LoadedRowHeaderPresenter
        ' Row headers show a 1-based number built as each header loads, so the row at index 0
        ' shows "1". DataLog and MsgLog do the same below.
        Dim textBlock As New TextBlock()
        textBlock.Text = (e.Row.Index + 1).ToString
        textBlock.VerticalAlignment = VerticalAlignment.Center
        textBlock.HorizontalAlignment = HorizontalAlignment.Center
        CType(e.Row.HeaderPresenter, ContentControl).Content = textBlock
    End Sub


    ''' <summary>
    ''' R_D, R_M, R_Y and R_A pass 1, 2, 3 and 4 to LoadDataLog while the operation log (R_L) is
    ''' showing, otherwise to LoadMsgLog.
    ''' </summary>
    Private Sub R_D_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles R_D.Click
        If R_L.IsChecked.GetValueOrDefault Then
            LoadDataLog(1)
        Else
            LoadMsgLog(1)
        End If
    End Sub

    Private Sub R_M_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles R_M.Click
        If R_L.IsChecked.GetValueOrDefault Then
            LoadDataLog(2)
        Else
            LoadMsgLog(2)
        End If
    End Sub

    Private Sub R_Y_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles R_Y.Click
        If R_L.IsChecked.GetValueOrDefault Then
            LoadDataLog(3)
        Else
            LoadMsgLog(3)
        End If
    End Sub

    Private Sub R_A_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles R_A.Click
        If R_L.IsChecked.GetValueOrDefault Then
            LoadDataLog(4)
        Else
            LoadMsgLog(4)
        End If
    End Sub


    Private Sub R_L_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles R_L.Click
        ' Acts only when the click leaves R_L checked. It shows DataLog, hides MsgLog, and resets
        ' the period to R_D so the checked button matches the value 1 that is loaded.
        If R_L.IsChecked.GetValueOrDefault Then
            DataLog.Visibility = Windows.Visibility.Visible
            MsgLog.Visibility = Windows.Visibility.Collapsed
            R_D.IsChecked = True
            LoadDataLog(1)
        End If
    End Sub

    Private Sub R_X_Click(sender As Object, e As RoutedEventArgs) Handles R_X.Click
        If R_X.IsChecked.GetValueOrDefault Then
            DataLog.Visibility = Windows.Visibility.Collapsed
            MsgLog.Visibility = Windows.Visibility.Visible
            ' Reset the period to R_D and load with 1, as R_L does for the operation log.
            R_D.IsChecked = True
            LoadMsgLog(1)
        End If
    End Sub

    Private Sub B_Log_Refresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Log_Refresh.Click
        ' Checks run in the order D, M, Y. If none of them is checked, the value 4 is used.
        ' R_L loads the operation log, otherwise the message log loads.
        If R_D.IsChecked.GetValueOrDefault Then
            If R_L.IsChecked.GetValueOrDefault Then
                LoadDataLog(1)
            Else
                LoadMsgLog(1)
            End If
        ElseIf R_M.IsChecked.GetValueOrDefault Then
            If R_L.IsChecked.GetValueOrDefault Then
                LoadDataLog(2)
            Else
                LoadMsgLog(2)
            End If
        ElseIf R_Y.IsChecked.GetValueOrDefault Then
            If R_L.IsChecked.GetValueOrDefault Then
                LoadDataLog(3)
            Else
                LoadMsgLog(3)
            End If
        ElseIf R_L.IsChecked.GetValueOrDefault Then
            LoadDataLog(4)
        Else
            LoadMsgLog(4)
        End If
    End Sub

    Private Sub B_Log_Out_Click(sender As Object, e As RoutedEventArgs) Handles B_Log_Out.Click
        ' The active log decides what is exported: DataLog under the name 操作日志 when R_L is
        ' checked, otherwise MsgLog under 消息日志. The name ends up in UserLog.
        If R_L.IsChecked.GetValueOrDefault Then OutputExcel(DataLog, "操作日志") Else OutputExcel(MsgLog, "消息日志")
    End Sub

    ''' <summary>
    ''' Writes the grid's shown columns, a header row and then the loaded rows, to an Excel file the
    ''' user picks, in the formats ChildOutput exports. The columns bind "[FIELD]" to the row.
    ''' </summary>
    Private Sub OutputExcel(DG As C1DataGrid, Name As String)
        ' Only a missing ItemsSource is rejected; a source with no rows still produces a file that
        ' holds just the header row.
        If DG.ItemsSource Is Nothing Then
            C1MessageBox.Show("没有可导出的数据！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Dim ExcelFile As New Microsoft.Win32.SaveFileDialog()
        ExcelFile.DefaultExt = "xlsx"
        ' The order of the filter entries sets FilterIndex: 1 is .xls, 2 is .xlsx and 3 is .xlsm,
        ' which the SaveToMemory branch below depends on. The labels come from the resources
        ' C_Output022 to C_Output024.
        ExcelFile.Filter = CType(Application.Current.Resources("C_Output022"), String) + "(*.xls)|*.xls|" + CType(Application.Current.Resources("C_Output023"), String) + "(*.xlsx)|*.xlsx|" + CType(Application.Current.Resources("C_Output024"), String) + "(*.xlsm)|*.xlsm"
        If ExcelFile.ShowDialog() = True Then
            Try
                Dim WB As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbookSet(System.Globalization.CultureInfo.CurrentCulture).Workbooks.Add()
                Dim Cell As SpreadsheetGear.IRange = WB.ActiveWorksheet.Cells
                ' C advances only for exported columns, so hidden or unbound columns leave no
                ' gaps. For example, visible A, hidden B and visible C land in sheet columns 0 and
                ' 1.
                Dim C As Integer = 0
                For Each Col As C1.WPF.DataGrid.DataGridColumn In DG.Columns
                    Dim BC As C1.WPF.DataGrid.DataGridBoundColumn = TryCast(Col, C1.WPF.DataGrid.DataGridBoundColumn)
                    If BC IsNot Nothing AndAlso Col.Visibility = Windows.Visibility.Visible Then
                        ' A binding path such as "[NAME]" is trimmed to NAME, the DataRow column
                        ' key. A binding of another type makes CType throw, which the Catch
                        ' reports.
                        Dim Field As String = CType(BC.Binding, System.Windows.Data.Binding).Path.Path.Trim("["c, "]"c)
                        ' Row 0 holds the headers and data starts at row 1. Each exported column
                        ' walks the whole ItemsSource again, so k columns and n rows give k times
                        ' n cell writes.
                        Cell(0, C).Value = Col.Header.ToString
                        Dim R As Integer = 1
                        ' Every item must be a DataRow; any other item type fails the loop cast
                        ' and ends the export through the Catch.
                        For Each Row As DataRow In DG.ItemsSource
                            Cell(R, C).Value = Row(Field)
                            R += 1
                        Next
                        C += 1
                    End If
                Next
                Dim ExcelData() As Byte
                ' FilterIndex on SaveFileDialog is 1-based, and any value other than 1 or 2 falls
                ' through to the macro-enabled format.
                If ExcelFile.FilterIndex = 1 Then
                    ExcelData = WB.SaveToMemory(SpreadsheetGear.FileFormat.Excel8)
                ElseIf ExcelFile.FilterIndex = 2 Then
                    ExcelData = WB.SaveToMemory(SpreadsheetGear.FileFormat.OpenXMLWorkbook)
                Else
                    ExcelData = WB.SaveToMemory(SpreadsheetGear.FileFormat.OpenXMLWorkbookMacroEnabled)
                End If
                ' The bytes are written in one call, and UserLog and the success message run only
                ' after the write succeeds. Any failure from building the workbook to writing it
                ' shows E1113 and logs nothing.
                IO.File.WriteAllBytes(ExcelFile.FileName, ExcelData)
                UserLog("导出", Name)
                C1MessageBox.Show(CType(Application.Current.Resources("C_Output018"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3 & "E1113", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub B_Log_Clear_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Log_Clear.Click
        ' Clearing goes through B_CLog_Click only on Yes; the question text says every log of the
        ' current type is removed.
        C1MessageBox.Show("是否真的要清除此类型的所有日志？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(r As MessageBoxResult) If r = MessageBoxResult.Yes Then B_CLog_Click(sender, e))
    End Sub


    Private Sub DataLog_LoadedRowHeaderPresenter(ByVal sender As Object, ByVal e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles DataLog.LoadedRowHeaderPresenter
        Dim textBlock As New TextBlock()
        textBlock.Text = (e.Row.Index + 1).ToString
        textBlock.VerticalAlignment = VerticalAlignment.Center
        textBlock.HorizontalAlignment = HorizontalAlignment.Center
        CType(e.Row.HeaderPresenter, ContentControl).Content = textBlock
    End Sub


    Private Sub MsgLog_LoadedRowHeaderPresenter(ByVal sender As Object, ByVal e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles MsgLog.LoadedRowHeaderPresenter
        Dim textBlock As New TextBlock()
        textBlock.Text = (e.Row.Index + 1).ToString
        textBlock.VerticalAlignment = VerticalAlignment.Center
        textBlock.HorizontalAlignment = HorizontalAlignment.Center
        CType(e.Row.HeaderPresenter, ContentControl).Content = textBlock
    End Sub


    Private Sub B_Backup_Exc_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Backup_Exc.Click
        ' Steps run in a fixed order: BACKUP DATABASE, a transaction that writes the database name
        ' and directory into SYS_BASIS rows 9 and 10, then a SYS_BACKUP record. A failed backup
        ' stops before the later steps.
        If T_Database.Text = "" Then
            C1MessageBox.Show("数据库名称不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        If T_Backup.Text = "" Then
            C1MessageBox.Show("备份目录不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        If T_Flies.Text = "" Then
            C1MessageBox.Show("备份文件名不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Try
            ClearCmdB()
            ' Every error path below turns IsLoading off again; the success path does not reset it
            ' here and calls LoadBackup instead.
            DataBackup.IsLoading = True
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@DATABASENAME", T_Database.Text)
            ' KBOnline picks the directory: the typed T_Backup.Text when it is False, T_Backup.Tag
            ' when it is True. Directory and file name are joined with no separator, so "D:\Bak\"
            ' and "db.bak" give "D:\Bak\db.bak", and a directory without a trailing separator
            ' merges into the name.
            If KBOnline = False Then
                CmdB.CommandText = "Backup Database @DATABASENAME to disk=@DISK"
                CmdB.Parameters.AddWithValue("@DISK", T_Backup.Text & T_Flies.Text)
            Else
                CmdB.CommandText = "Backup Database @DATABASENAME to disk=@DISK"
                CmdB.Parameters.AddWithValue("@DISK", T_Backup.Tag + "" + T_Flies.Text)
            End If
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            Dim result As DbCommandExecuteResult
            result = CmdB.Execute
            ' An empty ErrMsg means success; any other text is shown with E1039 and nothing else
            ' runs.
            If result.ErrMsg = "" Then
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Transaction
                Dim itemu As New TransactionItem
                ' Doubling single quotes keeps the typed text inside the SQL literal, so a'b is
                ' stored as a''b before the database unescapes it.
                itemu.CommandText = "UPDATE SYS_BASIS SET TITLE='" & Replace(T_Database.Text, "'", "''") & "' Where ID=9"
                itemu.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(itemu)
                Dim itemi As New TransactionItem
                itemi.CommandText = "UPDATE SYS_BASIS SET TITLE='" & Replace(T_Backup.Text, "'", "''") & "' Where ID=10"
                itemi.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(itemi)
                CmdB.Execute()
                ClearCmdB()
                CmdB.CommandText = "INSERT INTO SYS_BACKUP(ID,DATABASENAME,BACKUPPATH,FILESNAME) VALUES(@ID,@DATABASENAME,@BACKUPPATH,@FILESNAME)"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.NonQuery
                CmdB.Parameters.Clear()
                ' Directory and file name are stored in separate columns; RestoreBackup joins
                ' BACKUPPATH and FILESNAME again to find the file.
                CmdB.Parameters.AddWithValue("@ID", Guid.NewGuid.ToString())
                CmdB.Parameters.AddWithValue("@DATABASENAME", T_Database.Text)
                If KBOnline = False Then
                    CmdB.Parameters.AddWithValue("@BACKUPPATH", T_Backup.Text)
                Else
                    CmdB.Parameters.AddWithValue("@BACKUPPATH", T_Backup.Tag)
                End If
                CmdB.Parameters.AddWithValue("@FILESNAME", T_Flies.Text)
                result = CmdB.Execute
                If result.ErrMsg = "" Then
                    UserLog("备份", T_Flies.Text)
                    LoadBackup()
                    ' B_Backup_Clear is enabled after a successful backup only when UUID equals
                    ' the fixed value.
                    If UUID = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
                        B_Backup_Clear.IsEnabled = True
                    End If
                    ' The next default name is twelve digits, two each for year, month, day, hour,
                    ' minute and second, followed by .bak.
                    T_Flies.Text = Format(Now, "yyMMddHHmmss") & ".bak"
                    C1MessageBox.Show("数据库备份完成，附件及附件型图片需要手工在服务器安装目录下ClientBin文件中压缩拷贝备份！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                Else
                    DataBackup.IsLoading = False
                    C1MessageBox.Show(result.ErrMsg, MsgT3 & "E1038", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            Else
                DataBackup.IsLoading = False
                C1MessageBox.Show(result.ErrMsg, MsgT3 & "E1039", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            DataBackup.IsLoading = False
            C1MessageBox.Show(ex.Message, MsgT3 & "E1040", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub B_Backup_Refresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Backup_Refresh.Click
        LoadBackup()
    End Sub


    Private Sub B_Backup_Del_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Backup_Del.Click
        If DataBackup.SelectedIndex = -1 Then
            C1MessageBox.Show("请选择需要删除的备份记录！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' On Yes, BB_BackupD_Click removes only the record; as the question says, the backup file
        ' stays on disk.
        C1MessageBox.Show("是否真的要删除选择的备份记录？删除此记录并没有实际删除备份文件，以后还可以数据库中手工进行恢复！", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(r As MessageBoxResult) If r = MessageBoxResult.Yes Then BB_BackupD_Click(sender, e))
    End Sub

    Private Sub B_Backup_Res_Click(sender As Object, e As RoutedEventArgs) Handles B_Backup_Res.Click
        If DataBackup.SelectedIndex = -1 Then
            C1MessageBox.Show("请选择需要恢复的备份记录！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' The row is captured before asking, so the restore uses the row that was selected when
        ' the question appeared, even if the selection changes before the answer.
        Dim Row As System.Data.Wpf.Sqlite.DataRow = DataBackup.SelectedItem
        C1MessageBox.Show("是否真的要用选择的备份恢复数据库？当前数据将被备份中的数据替换！", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(r As MessageBoxResult) If r = MessageBoxResult.Yes Then RestoreBackup(Row))
    End Sub

    ' The backup file is the record's directory and file name joined as B_Backup_Exc wrote it.
    Private Sub RestoreBackup(ByVal Row As System.Data.Wpf.Sqlite.DataRow)
        Try
            ClearCmdB()
            CmdB.CommandText = "Restore Database @DATABASENAME from disk=@DISK"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.AddWithValue("@DATABASENAME", Row("DATABASENAME"))
            ' The path is BACKUPPATH followed directly by FILESNAME, the same joining without a
            ' separator that the backup used.
            CmdB.Parameters.AddWithValue("@DISK", Row("BACKUPPATH") & Row("FILESNAME"))
            Dim result As DbCommandExecuteResult = CmdB.Execute
            If result.ErrMsg = "" Then
                UserLog("恢复", Row("FILESNAME"))
                LoadBackup()
                ' After a successful restore the list is reloaded and the user is told to restart
                ' the program.
                C1MessageBox.Show("数据库恢复完成，需要重新打开软件方能生效！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(result.ErrMsg, MsgT3 & "E1043", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1044", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub B_Backup_Clear_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Backup_Clear.Click
        ' Uses a warning icon instead of a question icon, and on Yes hands over to
        ' B_ClearTable_Click.
        C1MessageBox.Show("清除调试使用临时表有一定风险，请做好备份！是否立即清理？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Warning, Sub(r As MessageBoxResult) If r = MessageBoxResult.Yes Then B_ClearTable_Click(sender, e))
    End Sub

End Class
