' Backs a system settings page that lists recorded database backups in a grid and saves the basic
' configuration. Saving collects every setting into one batched transaction of parameterized
' UPDATE statements against numbered rows of SYS_BASIS, plus the top-level department name in
' SYS_DEPT. It runs that batch through the shared CmdB command and can then compact the database
' with VACUUM. The image buttons keep the chosen picture's bytes in a text box's Tag, and the
' clear buttons reset Tag to Nothing; saving reads those Tags to decide between writing bytes or
' NULL. ClearCmdB is called before each of the three uses of CmdB, ahead of setting its mode, type
' and text.
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF
Imports C1.WPF.Themes
Imports WelviTo.KBModule
Imports Microsoft.Win32
Imports SpreadsheetGear
Imports System.Data.Wpf.Sqlite.SqliteHelper
Partial Public Class BasicSys
    Inherits Page

    '加载备份列表
    Private Sub LoadBackup()
        Try
            ' The restore button is disabled unless the global UUID equals this one fixed value;
            ' nothing in this method turns it back on.
            If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
                B_Backup_Res.IsEnabled = False
            End If
            Call ClearCmdB()
            CmdB.CommandText = "SELECT ID,SEQ,DATABASENAME,BACKUPPATH,FILESNAME FROM SYS_BACKUP ORDER BY SEQ DESC"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim ret = CmdB.Execute
            ' The old rows are detached before the result is checked, so a failed query leaves the
            ' grid empty instead of showing stale backups.
            DataBackup.ItemsSource = Nothing
            If ret.ErrMsg = "" Then
                ' Columns are built only on the first load and reused on later reloads, since the
                ' query always returns the same five fields. Each column binds with indexer syntax
                ' on the original field name and is relabeled afterwards. For example, BACKUPPATH
                ' binds to "[BACKUPPATH]" and then shows the header 备份路径.
                If DataBackup.Columns.Count = 0 Then
                    For cy As Integer = 1 To ret.ReaderResult.Columns.Count
                        Dim Col As New C1.WPF.DataGrid.DataGridTextColumn
                        Col.Header = ret.ReaderResult.Columns(cy - 1).ColumnName
                        Col.CanUserSort = True
                        Col.Binding = New System.Windows.Data.Binding("[" & Col.Header.ToString & "]")
                        ' ID stays bound but collapsed, so rows keep their key without showing it.
                        If Col.Header = "ID" Then
                            Col.Visibility = Visibility.Collapsed
                        End If
                        If Col.Header = "SEQ" Then
                            Col.Header = "顺序"
                        ElseIf Col.Header = "DATABASENAME" Then
                            Col.Header = "数据库名称"
                        ElseIf Col.Header = "BACKUPPATH" Then
                            Col.Header = "备份路径"
                        ElseIf Col.Header = "FILESNAME" Then
                            Col.Header = "备份文件名"
                        End If
                        DataBackup.Columns.Add(Col)
                    Next
                End If
                ' Rows arrive newest first because the query orders by SEQ descending.
                DataBackup.ItemsSource = ret.ReaderResult.Rows
                DataBackup.IsLoading = False
            Else
                C1MessageBox.Show(ret.ErrMsg, MsgT3 & "E1019", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
            ' Drops the reference to the reader result and forces a collection, so the page does
            ' not keep a second copy of the table.
            ret.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1020", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub
    '保存配置
    Private Sub B_Save_Click(sender As Object, e As RoutedEventArgs) Handles B_Save.Click
        ' Title and company name are required. When VerID is 1, the version name may not contain
        ' 企业; InStr returns a 1-based position, or 0 when the text is absent.
        If T_Title.Text = "" Then
            C1MessageBox.Show("系统标题不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_Company.Text = "" Then
            C1MessageBox.Show("单位名称不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If VerID = 1 Then
            If InStr(T_VerName.Text, "企业") > 0 Then
                C1MessageBox.Show("版本中不能包含企业版文字！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If
        Try
            Call ClearCmdB()
            ' In Transaction mode, every TransactionItem added below is held until the single
            ' Execute call near the end runs them all together.
            CmdB.ExecuteType = DbExecuteType.Transaction
            CmdB.CommandType = DbCommandType.Text
            CmdB.CommandText = "A"
            Dim Trans As New TransactionItem
            ' SYS_BASIS acts as a key-value table addressed by ID. Most settings go into the TITLE
            ' column, while rows 2 and 3 store images in IMAGEDATA.
            Trans.CommandText = "Update SYS_BASIS Set TITLE=@TITLE Where ID=1"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            Trans.Parameters.AddWithValue("@Title", T_Title.Text)
            CmdB.Transaction.Add(Trans)
            '标题图片
            If T_TitleImg.Tag IsNot Nothing Then
                ' The Tag holds the bytes read by B_TI_Click. After a clear it is Nothing, and the
                ' else branch writes NULL without any parameter.
                Trans = New TransactionItem
                Trans.CommandText = "Update SYS_BASIS Set IMAGEDATA=@IMAGEDATA Where ID=2"
                Trans.CommandType = DbCommandType.Text
                Trans.Parameters.Clear()
                Trans.Parameters.AddWithValue("@IMAGEDATA", T_TitleImg.Tag)
            Else
                Trans = New TransactionItem
                Trans.CommandText = "Update SYS_BASIS Set IMAGEDATA = null Where ID=2"
                Trans.CommandType = DbCommandType.Text
            End If
            CmdB.Transaction.Add(Trans)
            '左上角图片
            If T_TopImg.Tag IsNot Nothing Then
                ' Row 3 takes its image from T_TopImg, which is filled by B_LI_Click and emptied
                ' by B_LC_Click.
                Trans = New TransactionItem
                Trans.CommandText = "UPDATE SYS_BASIS SET IMAGEDATA=@IMAGEDATA WHERE ID=3"
                Trans.CommandType = DbCommandType.Text
                Trans.Parameters.Clear()
                Trans.Parameters.AddWithValue("@IMAGEDATA", T_TopImg.Tag)
            Else
                Trans = New TransactionItem
                Trans.CommandText = "UPDATE SYS_BASIS Set IMAGEDATA = NULL WHERE ID=3"
                Trans.CommandType = DbCommandType.Text
            End If
            CmdB.Transaction.Add(Trans)
            'Update SYS_DEPT
            Trans = New TransactionItem
            ' The company name is written to every department row whose PID is '-1'.
            Trans.CommandText = "UPDATE SYS_DEPT Set DEPTNAME=@DEPTNAME WHERE PID='-1'"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            Trans.Parameters.AddWithValue("@DEPTNAME", T_Company.Text)
            CmdB.Transaction.Add(Trans)
            '提交标语
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=11"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            Trans.Parameters.AddWithValue("@TITLE", T_Remark.Text)
            CmdB.Transaction.Add(Trans)
            '代办任务
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=12"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            ' Check boxes are stored as the strings "1" or "0". IsChecked is a nullable Boolean,
            ' and an unset value falls into the Else branch, so it saves "0".
            If IsTask.IsChecked Then
                Trans.Parameters.AddWithValue("@TITLE", "1")
            Else
                Trans.Parameters.AddWithValue("@TITLE", "0")
            End If
            CmdB.Transaction.Add(Trans)
            '报表显示否
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=7"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            If IsReport.IsChecked Then
                Trans.Parameters.AddWithValue("@TITLE", "1")
            Else
                Trans.Parameters.AddWithValue("@TITLE", "0")
            End If
            CmdB.Transaction.Add(Trans)
            '代办任务全员共享
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS Set TITLE=@TITLE Where ID=15"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            If IsAgentTask.IsChecked Then
                Trans.Parameters.AddWithValue("@TITLE", "1")
            Else
                Trans.Parameters.AddWithValue("@TITLE", "0")
            End If
            CmdB.Transaction.Add(Trans)
            '底部模块
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS Set TITLE=@TITLE Where ID=16"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            If IsModule.IsChecked Then
                Trans.Parameters.AddWithValue("@TITLE", "1")
            Else
                Trans.Parameters.AddWithValue("@TITLE", "0")
            End If
            CmdB.Transaction.Add(Trans)
            '密码长度
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS Set TITLE=@TITLE Where ID=17"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            ' The global PassLen is updated before the batch runs, so it holds the new length even
            ' if the save later fails.
            PassLen = CInt(T_PassLen.Value)
            Trans.Parameters.AddWithValue("@TITLE", T_PassLen.Value)
            CmdB.Transaction.Add(Trans)
            '系统锁定
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=18"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            '0,0系统锁定关闭 1,0客户锁定 0,1管理员锁定,1,1客户和管理员同时锁定,用逗号隔开
            PassLen = CInt(T_PassLen.Value)
            ' The two lock boxes are encoded as "user,admin" flags by testing three combinations
            ' in turn, with "0,1" as the fallback. For example, user checked and admin unchecked
            ' fails the first test, then passes the second, giving "1,0". The global UserLock is
            ' set alongside the parameter, again before anything is committed.
            Dim A, B As Boolean?
            A = Not IsUserLock.IsChecked
            B = Not IsAdminLock.IsChecked
            If A And B Then    '0,0不锁
                Trans.Parameters.AddWithValue("@TITLE", "0,0")
                UserLock = "0,0"
            Else
                A = IsUserLock.IsChecked
                B = Not IsAdminLock.IsChecked
                If A And B Then    '1,0客户锁定
                    Trans.Parameters.AddWithValue("@TITLE", "1,0")
                    UserLock = "1,0"
                Else
                    A = IsUserLock.IsChecked
                    B = IsAdminLock.IsChecked
                    If A And B Then    '1,1客户和管理员同时锁定
                        Trans.Parameters.AddWithValue("@TITLE", "1,1")
                        UserLock = "1,1"
                    Else    '0,1管理员锁定
                        Trans.Parameters.AddWithValue("@TITLE", "0,1")
                        UserLock = "0,1"
                    End If
                End If
            End If
            CmdB.Transaction.Add(Trans)
            '帮助文档地址
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=20"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            Trans.Parameters.AddWithValue("@TITLE", T_HelpUrl.Text)
            CmdB.Transaction.Add(Trans)
            '帮助文档名称
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=21"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            Trans.Parameters.AddWithValue("@TITLE", T_HelpName.Text)
            CmdB.Transaction.Add(Trans)
            '版本名称ID=22
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=22"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            Trans.Parameters.AddWithValue("@TITLE", T_VerName.Text)
            CmdB.Transaction.Add(Trans)
            '报表名称
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=23"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            Trans.Parameters.AddWithValue("@TITLE", T_ReportName.Text)
            CmdB.Transaction.Add(Trans)
            '支持电话ID=24
            Trans = New TransactionItem
            Trans.CommandText = "UPDATE SYS_BASIS SET TITLE=@TITLE Where ID=24"
            Trans.CommandType = DbCommandType.Text
            Trans.Parameters.Clear()
            Trans.Parameters.AddWithValue("@TITLE", T_Support.Text)
            CmdB.Transaction.Add(Trans)
            ' The progress bar spins while the batch runs, and every result branch below,
            ' including the exception handler, switches it off.
            PBLoad.IsIndeterminate = True
            Dim RetB As DbCommandExecuteResult
            RetB = CmdB.Execute
            If RetB.ErrMsg = "" Then
                ' VACUUM runs only after the settings batch has succeeded, as its own non-query
                ' statement outside the transaction. If it fails, E1023 is shown, but the settings
                ' are already written.
                If IsZip.IsChecked Then  '选中压缩时执行压缩
                    Call ClearCmdB()
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.CommandText = "VACUUM"
                    Dim RetBs As DbCommandExecuteResult = CmdB.Execute
                    If RetBs.ErrMsg = "" Then
                        ' The configuration change is logged only when every requested step has
                        ' succeeded.
                        UserLog("修改配置", "")
                        PBLoad.IsIndeterminate = False
                        C1MessageBox.Show("保存完成，部分设置需要重新打开软件方能生效！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                    Else
                        PBLoad.IsIndeterminate = False
                        C1MessageBox.Show(RetBs.ErrMsg, MsgT3 & "E1023", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    End If
                Else
                    ' This is the success path when compaction is not requested: the change is
                    ' logged and the same restart notice is shown.
                    UserLog("修改配置", "")
                    PBLoad.IsIndeterminate = False
                    C1MessageBox.Show("保存完成，部分设置需要重新打开软件方能生效！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                End If
            Else
                PBLoad.IsIndeterminate = False
                ' Both the batch error and the VACUUM error share code E1023, while E1024 marks an
                ' exception thrown anywhere in the method.
                C1MessageBox.Show(RetB.ErrMsg, MsgT3 & "E1023", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            PBLoad.IsIndeterminate = False
            C1MessageBox.Show(ex.Message, MsgT3 & "E1024", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '点击左上角标题图片按钮
    Private Sub B_TI_Click(sender As Object, e As RoutedEventArgs) Handles B_TI.Click
        ' Only single .png or .jpg files can be picked. Cancelling leaves the current Tag and text
        ' unchanged.
        Dim Dlg As New OpenFileDialog
        Dlg.Filter = "图片文件(*.png,*.jpg)|*.png;*.jpg"
        Dlg.Multiselect = False
        Try
            If Dlg.ShowDialog = True Then
                Dim img As New System.Windows.Media.Imaging.BitmapImage
                img.StreamSource = Dlg.OpenFile
                ' Only the byte array kept in Tag reaches the database when the user saves; the
                ' label switches to 已选图片 to show a picture is pending.
                T_TitleImg.Tag = StreamToBytes(Dlg.OpenFile)
                T_TitleImg.Text = "已选图片"
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, "提示！", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '点击清空左上角标题按钮
    Private Sub B_TC_Click(sender As Object, e As RoutedEventArgs) Handles B_TC.Click
        ' Nothing is written here. A Yes answer only resets the Tag and label, so the next save
        ' sets row 2's image to NULL, and a No answer leaves the picked image in place.
        C1MessageBox.Show("是否真的要清空图片标题？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(r As MessageBoxResult)
                                                                                                              If r = MessageBoxResult.Yes Then
                                                                                                                  T_TitleImg.Tag = Nothing
                                                                                                                  T_TitleImg.Text = "尚未上传"
                                                                                                              End If
                                                                                                          End Sub)
    End Sub
    '点击上传登录图片按钮
    Private Sub B_LI_Click(sender As Object, e As RoutedEventArgs) Handles B_LI.Click
        ' Works the same way as the title image picker, but fills T_TopImg, whose bytes are saved
        ' to row 3.
        Dim Dlg As New OpenFileDialog
        Dlg.Filter = "图片文件(*.png,*.jpg)|*.png;*.jpg"
        Dlg.Multiselect = False
        Try
            If Dlg.ShowDialog = True Then
                Dim img As New System.Windows.Media.Imaging.BitmapImage
                img.StreamSource = Dlg.OpenFile
                T_TopImg.Tag = StreamToBytes(Dlg.OpenFile)
                T_TopImg.Text = "已选图片"
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, "提示！", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '点击清空登录图片按钮
    Private Sub B_LC_Click(sender As Object, e As RoutedEventArgs) Handles B_LC.Click
        ' As with the title image, a Yes answer only marks the picture for removal. The database
        ' row changes when the settings are saved.
        C1MessageBox.Show("是否真的要清空登录图片？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(r As MessageBoxResult)
                                                                                                              If r = MessageBoxResult.Yes Then
                                                                                                                  T_TopImg.Tag = Nothing
                                                                                                                  T_TopImg.Text = "尚未上传"
                                                                                                              End If
                                                                                                          End Sub)
    End Sub
End Class
