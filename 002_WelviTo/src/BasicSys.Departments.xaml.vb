' Manages departments on the BasicSys page. Selecting a tree node loads that node's child
' departments into the DataDept grid. Selecting a grid row copies that department into the edit
' fields, and the add, edit and delete handlers write SYS_DEPT through the shared CmdB command.
' Every database step follows the same order: ClearCmdB, then set the text, type and parameters,
' then Execute, and test ErrMsg for an empty string before reading any result. Control tags carry
' IDs between handlers: T_DeptName.Tag holds the row's DID, T_DeptParent.Tag the parent ID and
' T_DeptNumber.Tag the row's ADDUID. After a successful write, LoadDept reloads the tree and
' UserLog records the action.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.Wpf.Sqlite
Imports System.Windows.Markup
Imports System.Reflection.Emit
Imports C1.WPF
Imports System.Data.Common
Imports SpreadsheetGear
Imports SpreadsheetGear.Wpf

Partial Public Class BasicSys
    Inherits Page

#Region "部门管理"
    ''' <summary>
    ''' Fills the grid with the direct children of the selected node, matching the node's Tag
    ''' against PID. It also resets T_DeptParent, so a later add or edit uses this node as the
    ''' parent.
    ''' </summary>
    Private Sub TreeDept_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TreeDept.SelectionChanged
        If TreeDept.SelectedItem IsNot Nothing Then
            Dim ItemTemp As New TextBlock
            ' The node header must be a StackPanel whose second child, index 1, is the name
            ' TextBlock. Any other layout throws here, outside the Try, so the error is not
            ' caught. The New TextBlock above is replaced at once.
            ItemTemp = CType(CType(CType(TreeDept.SelectedItem, C1.WPF.C1HierarchicalPresenter).Header, StackPanel).Children(1), TextBlock)
            T_DeptParent.Tag = (CType(TreeDept.SelectedItem, FrameworkElement).Tag)
            T_DeptParent.Text = "上级部门：" & ItemTemp.Text
            Try
                ClearCmdB()
                DataDept.IsLoading = True
                CmdB.CommandText = "SELECT DID,PID,ADDUID,DEPTNUMBER,DEPTNAME,DEPTREMARK,DEPTCUSTOMTEXT1,DEPTCUSTOMTEXT2,DEPTCUSTOMTEXT3 FROM SYS_DEPT WHERE PID=@PID ORDER BY DEPTNUMBER"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.Parameters.Clear()
                ' Appending "" turns a Nothing Tag into an empty string, so the parameter is never
                ' null. A node with an empty Tag then matches rows whose PID is ''.
                CmdB.Parameters.AddWithValue("@PID", CType(TreeDept.SelectedItem, FrameworkElement).Tag & "")
                Dim Res As DbCommandExecuteResult = CmdB.Execute
                ' The grid is cleared before ErrMsg is checked, so a failed query leaves it empty
                ' rather than showing the previous node's rows.
                DataDept.Columns.Clear()
                DataDept.ItemsSource = Nothing
                If Res.ErrMsg = "" Then
                    ' DataSet.Tables.Add throws if a table with the same name is already present,
                    ' so the previous result is removed first.
                    If Ds.Tables.IndexOf("DeptTempTable") <> -1 Then
                        Ds.Tables.Remove("DeptTempTable")
                    End If
                    Res.ReaderResult.TableName = "DeptTempTable"
                    Ds.Tables.Add(Res.ReaderResult)
                    ' Columns follow the reader's column order. S - 1 maps the 1-based loop onto
                    ' 0-based columns; for example, S = 4 gives DEPTNUMBER.
                    For S As Integer = 1 To Ds.Tables("DeptTempTable").Columns.Count
                        Dim NewColums As New C1.WPF.DataGrid.DataGridTextColumn
                        NewColums.Header = Ds.Tables("DeptTempTable").Columns(S - 1).ColumnName
                        NewColums.CanUserSort = True
                        ' The binding is built from the raw column name before the header is
                        ' renamed, so "[DEPTNUMBER]" still reads the row by its field name after
                        ' the header becomes Chinese text.
                        NewColums.Binding = New System.Windows.Data.Binding("[" & NewColums.Header.ToString & "]")
                        ' The ID columns are only hidden. They stay in each row because
                        ' DataDept_SelectionChanged reads DID, PID and ADDUID from it.
                        If NewColums.Header = "DID" Or NewColums.Header = "PID" Or NewColums.Header = "ADDUID" Then
                            NewColums.Visibility = Visibility.Collapsed
                        ElseIf NewColums.Header = "DEPTNUMBER" Then
                            NewColums.Header = "部门编号"
                        ElseIf NewColums.Header = "DEPTNAME" Then
                            NewColums.Header = "部门名称"
                        ElseIf NewColums.Header = "DEPTREMARK" Then
                            NewColums.Header = "备注"
                        ElseIf NewColums.Header = "DEPTCUSTOMTEXT1" Then
                            NewColums.Header = "自定义字符1"
                        ElseIf NewColums.Header = "DEPTCUSTOMTEXT2" Then
                            NewColums.Header = "自定义字符2"
                        ElseIf NewColums.Header = "DEPTCUSTOMTEXT3" Then
                            NewColums.Header = "自定义字符3"
                        End If
                        DataDept.Columns.Add(NewColums)
                    Next
                    DataDept.ItemsSource = Ds.Tables("DeptTempTable").Rows
                    DataDept.IsLoading = False
                Else
                    DataDept.IsLoading = False
                    C1MessageBox.Show(Res.ErrMsg, MsgT3 & "E1027", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
                ' Drops the reader table reference. Ds still holds the same table as DeptTempTable
                ' for the grid.
                Res.ReaderResult = Nothing
                System.GC.Collect()
            Catch ex As Exception
                DataDept.IsLoading = False
                C1MessageBox.Show(ex.Message, MsgT3 & "E1028", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Row headers show a 1-based number, so Index 0 displays "1".
    ''' </summary>
    Private Sub DataDept_LoadedRowHeaderPresenter(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles DataDept.LoadedRowHeaderPresenter
        Dim RowN As New TextBlock
        RowN.Text = (e.Row.Index + 1).ToString
        RowN.VerticalAlignment = System.Windows.VerticalAlignment.Center
        RowN.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        e.Row.HeaderPresenter.Content = RowN
    End Sub
    ''' <summary>
    ''' Copies the first newly selected row into the fields and tags. When the selection is cleared,
    ''' AddedRanges has no rows, Rows(0) throws, and the empty Catch leaves the fields as they were.
    ''' </summary>
    Private Sub DataDept_SelectionChanged(sender As Object, e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs) Handles DataDept.SelectionChanged
        Try
            T_DeptName.Tag = e.AddedRanges.Rows(0).DataItem("DID").ToString
            ' Overwrites the parent set by the tree, so an edit made without picking a new tree
            ' node keeps the department's current parent.
            T_DeptParent.Tag = e.AddedRanges.Rows(0).DataItem("PID").ToString
            T_DeptNumber.Tag = e.AddedRanges.Rows(0).DataItem("ADDUID").ToString
            T_DeptNumber.Text = e.AddedRanges.Rows(0).DataItem("DEPTNUMBER").ToString
            T_DeptName.Text = e.AddedRanges.Rows(0).DataItem("DEPTNAME").ToString
            ' The optional fields are blanked before they are read. If one of the reads below
            ' throws, the fields it leaves unset are empty rather than showing the previous
            ' department.
            T_DeptRemark.Text = ""
            T_DeptCustom1.Text = ""
            T_DeptCustom2.Text = ""
            T_DeptCustom3.Text = ""
            T_DeptRemark.Text = e.AddedRanges.Rows(0).DataItem("DEPTREMARK").ToString
            T_DeptCustom1.Text = e.AddedRanges.Rows(0).DataItem("DEPTCUSTOMTEXT1").ToString
            T_DeptCustom2.Text = e.AddedRanges.Rows(0).DataItem("DEPTCUSTOMTEXT2").ToString
            T_DeptCustom3.Text = e.AddedRanges.Rows(0).DataItem("DEPTCUSTOMTEXT3").ToString
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Inserts a child of the selected tree node. The parent must be selected, and the number and
    ''' name must be non-empty. The number must also be unused anywhere in SYS_DEPT, not only among
    ''' siblings.
    ''' </summary>
    Private Sub B_Dept_Add_Click(sender As Object, e As RoutedEventArgs) Handles B_Dept_Add.Click
        If TreeDept.SelectedItem Is Nothing Then
            C1MessageBox.Show("请在树形列表中选择上级部门！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_DeptNumber.Text = "" Then
            C1MessageBox.Show("请填写部门编号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_DeptName.Text = "" Then
            C1MessageBox.Show("请填写部门名称！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ClearCmdB()
            CmdB.CommandText = "SELECT DEPTNUMBER FROM SYS_DEPT WHERE DEPTNUMBER=@DEPTNUMBER"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@DEPTNUMBER", T_DeptNumber.Text)
            Dim Res As DbCommandExecuteResult = CmdB.Execute
            If Res.ErrMsg = "" Then
                ' Any existing row with this number stops the add. The check and the insert run as
                ' separate commands.
                If Res.ReaderResult.Rows.Count > 0 Then
                    C1MessageBox.Show("部门编号已经存在，不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Else
                C1MessageBox.Show(Res.ErrMsg, MsgT3 & "E1098", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            End If
            ' The new DID is a GUID generated on the client, so no key is read back from the
            ' database.
            Dim NewDID As String = Guid.NewGuid.ToString
            ClearCmdB()
            CmdB.CommandText = "INSERT INTO SYS_DEPT(DID,PID,DEPTNUMBER,DEPTNAME,DEPTREMARK,DEPTCUSTOMTEXT1,DEPTCUSTOMTEXT2,DEPTCUSTOMTEXT3,ADDUID) VALUES(@DID,@PID,@DEPTNUMBER,@DEPTNAME,@DEPTREMARK,@DEPTCUSTOMTEXT1,@DEPTCUSTOMTEXT2,@DEPTCUSTOMTEXT3,@ADDUID)"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@DID", NewDID)
            CmdB.Parameters.AddWithValue("@PID", CType(TreeDept.SelectedItem, FrameworkElement).Tag)
            CmdB.Parameters.AddWithValue("@DEPTNUMBER", T_DeptNumber.Text)
            CmdB.Parameters.AddWithValue("@DEPTNAME", T_DeptName.Text)
            CmdB.Parameters.AddWithValue("@DEPTREMARK", T_DeptRemark.Text)
            CmdB.Parameters.AddWithValue("@DEPTCUSTOMTEXT1", T_DeptCustom1.Text)
            CmdB.Parameters.AddWithValue("@DEPTCUSTOMTEXT2", T_DeptCustom2.Text)
            CmdB.Parameters.AddWithValue("@DEPTCUSTOMTEXT3", T_DeptCustom3.Text)
            ' ADDUID stores the current UUID. Delete and edit later compare it, through
            ' T_DeptNumber.Tag, in their permission check.
            CmdB.Parameters.AddWithValue("@ADDUID", UUID)
            Dim Res2 As DbCommandExecuteResult = CmdB.Execute
            If Res2.ErrMsg = "" Then
                LoadDept()
                ' The log records the department name, while the delete handler logs the DID.
                UserLog("添加部门", T_DeptName.Text)
                C1MessageBox.Show("添加部门完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(Res2.ErrMsg, MsgT3 & "E1029", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1030", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the selected grid row. It first checks permission, then checks that no child
    ''' departments and no users point at the row, then asks for confirmation.
    ''' </summary>
    Private Sub B_Dept_Del_Click(sender As Object, e As RoutedEventArgs) Handles B_Dept_Del.Click
        If DataDept.SelectedItem Is Nothing Then
            C1MessageBox.Show("选择需要删除的部门！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Refuses only when all three conditions hold: UUID differs from the fixed literal, the
        ' row's ADDUID differs from UUID, and B_Dept_Refresh.Tag is set. While B_Dept_Refresh.Tag
        ' is Nothing, the check passes for everyone. And evaluates every operand.
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_DeptNumber.Tag <> UUID And B_Dept_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限删除选择的部门！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Captured in a local so the confirmation callback deletes the row selected now, even if
        ' the selection changes before the user answers.
        Dim DIDtemp As String = DataDept.SelectedItem("DID").ToString
        Try
            ClearCmdB()
            ' Two statements run in one command. ReaderDataSet holds one table per statement:
            ' index 0 lists child departments and index 1 lists users of the department.
            CmdB.CommandText = "SELECT DID FROM SYS_DEPT WHERE PID=@DID;"
            CmdB.CommandText &= "SELECT UUID FROM SYS_USER WHERE DID=@DID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@DID", DIDtemp)
            Dim Res As DbCommandExecuteResult = CmdB.Execute
            If Res.ErrMsg = "" Then
                If Res.ReaderDataSet(0).Rows.Count > 0 Then
                    C1MessageBox.Show("此部门存在下级部门不能删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
                If Res.ReaderDataSet(1).Rows.Count > 0 Then
                    C1MessageBox.Show("此部门存在用户不能删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
                ' Released before the dialog opens, since only the counts above were needed.
                Res.ReaderDataSet = Nothing
                ' C1MessageBox with a callback returns before the user answers, so the delete runs
                ' inside the lambda. The outer Try has already finished by then, which is why the
                ' lambda catches its own exceptions.
                C1MessageBox.Show("是否真的要删除选中的部门？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question,
                    Sub(DR As MessageBoxResult)
                        Try
                            If DR = MessageBoxResult.Yes Then
                                ClearCmdB()
                                CmdB.CommandText = "DELETE FROM SYS_DEPT WHERE DID=@DID"
                                CmdB.CommandType = DbCommandType.Text
                                CmdB.ExecuteType = DbExecuteType.NonQuery
                                CmdB.Parameters.Clear()
                                CmdB.Parameters.AddWithValue("@DID", DIDtemp)
                                Dim DelRes As DbCommandExecuteResult = CmdB.Execute
                                If DelRes.ErrMsg = "" Then
                                    LoadDept()
                                    ' The DID is logged because the department's other fields are
                                    ' no longer displayed in a known state after the reload.
                                    UserLog("删除部门", DIDtemp)
                                    C1MessageBox.Show("删除部门完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                                Else
                                    C1MessageBox.Show(DelRes.ErrMsg, MsgT3 & "E1032", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                End If
                            End If
                        Catch ex As Exception
                            C1MessageBox.Show(ex.Message, MsgT3 & "E1034", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        End Try
                    End Sub)
            Else
                C1MessageBox.Show(Res.ErrMsg.ToString, MsgT3 & "E1031", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1033", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Only validates and asks for confirmation. The checks read T_DeptName.Tag and
    ''' T_DeptParent.Tag as set by the latest tree or grid selection.
    ''' </summary>
    Private Sub B_Dept_Edit_Click(sender As Object, e As RoutedEventArgs) Handles B_Dept_Edit.Click
        If TreeDept.SelectedItem Is Nothing Then
            C1MessageBox.Show("请在树形列表中选择上级部门！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' T_DeptName.Tag is set only by selecting a grid row. Under VB comparison, a Nothing Tag
        ' also equals "", so it is rejected too.
        If T_DeptName.Tag = "" Then
            C1MessageBox.Show("请在部门列表中选择需要修改的部门！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Stops a department from being made its own parent. This happens when the grid row was
        ' selected after the tree node, because its PID tag was then replaced.
        If T_DeptName.Tag = T_DeptParent.Tag Then
            C1MessageBox.Show("上级部门不能是本部门！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_DeptNumber.Text = "" Then
            C1MessageBox.Show("请填写部门编号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_DeptName.Text = "" Then
            C1MessageBox.Show("请填写部门名称！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Same three-part permission rule as delete, applied to the row last selected in the grid.
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_DeptNumber.Tag <> UUID And B_Dept_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限修改选择的部门！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Nothing is written here. The update depends on the answer passed to DeptEditReturnResult.
        C1MessageBox.Show("是否真的要修改选中的部门？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf DeptEditReturnResult)
    End Sub
    ''' <summary>
    ''' Performs the edit in two steps. First it checks the number for duplicates, leaving out the
    ''' department itself. Then it updates every field, including PID, so the department moves under
    ''' whatever T_DeptParent.Tag holds at that moment.
    ''' </summary>
    Private Sub EditDpet()
        Try
            ClearCmdB()
            ' DID<>@DID leaves out the row being edited, so keeping its own number passes. For
            ' example, editing a row numbered 001 fails only if a different DID also has 001.
            CmdB.CommandText = "SELECT DEPTNUMBER FROM SYS_DEPT WHERE DEPTNUMBER=@DEPTNUMBER And DID<>@DID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@DEPTNUMBER", T_DeptNumber.Text)
            CmdB.Parameters.AddWithValue("@DID", T_DeptName.Tag & "")
            Dim Res As DbCommandExecuteResult = CmdB.Execute
            If Res.ErrMsg = "" Then
                If Res.ReaderResult.Rows.Count > 0 Then
                    C1MessageBox.Show("部门编号已经存在，不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Else
                C1MessageBox.Show(Res.ErrMsg, MsgT3 & "E1099", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            End If
            ClearCmdB()
            CmdB.CommandText = "UPDATE SYS_DEPT SET PID=@PID,DEPTNUMBER=@DEPTNUMBER,DEPTNAME=@DEPTNAME,DEPTREMARK=@DEPTREMARK,DEPTCUSTOMTEXT1=@DEPTCUSTOMTEXT1,DEPTCUSTOMTEXT2=@DEPTCUSTOMTEXT2,DEPTCUSTOMTEXT3=@DEPTCUSTOMTEXT3 WHERE DID=@DID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            ' Tag.ToString throws if the Tag is Nothing. The Catch below reports that as E1035 and
            ' nothing is updated.
            CmdB.Parameters.AddWithValue("@PID", T_DeptParent.Tag.ToString)
            CmdB.Parameters.AddWithValue("@DeptNumber", T_DeptNumber.Text)
            CmdB.Parameters.AddWithValue("@DeptName", T_DeptName.Text)
            CmdB.Parameters.AddWithValue("@DeptRemark", T_DeptRemark.Text)
            CmdB.Parameters.AddWithValue("@DEPTCUSTOMTEXT1", T_DeptCustom1.Text)
            CmdB.Parameters.AddWithValue("@DEPTCUSTOMTEXT2", T_DeptCustom2.Text)
            CmdB.Parameters.AddWithValue("@DEPTCUSTOMTEXT3", T_DeptCustom3.Text)
            ' The DID parameter is added after the SET values, and the statement's WHERE uses it
            ' to pick the single row.
            CmdB.Parameters.AddWithValue("@DID", T_DeptName.Tag.ToString)
            Dim Res2 As DbCommandExecuteResult = CmdB.Execute
            If Res2.ErrMsg = "" Then
                LoadDept()
                ' CStr converts the Object Tag holding the DID to text for the log.
                UserLog("修改部门", CStr(T_DeptName.Tag))
                C1MessageBox.Show("修改部门完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(Res2.ErrMsg, MsgT3 & "E1034", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1035", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the department data on demand through the same LoadDept used after each write.
    ''' </summary>
    Private Sub B_Dept_Refresh_Click(sender As Object, e As RoutedEventArgs) Handles B_Dept_Refresh.Click
        LoadDept()
    End Sub

    ''' <summary>
    ''' Shows the selected row's DID in a Prompt hosted by a fixed-size modal C1Window. Nothing
    ''' happens when no row is selected (SelectedIndex -1).
    ''' </summary>
    Private Sub ViewDeptID_Click(sender As Object, e As RoutedEventArgs) Handles ViewDeptID.Click
        If DataDept.SelectedIndex <> -1 Then
            ' The row is the data item of the grid's current selection.
            Dim sdr As DataRow = CType(DataDept.SelectedItem, Global.System.Data.Wpf.Sqlite.DataRow)
            Dim wWindow As New C1.WPF.C1Window
            Dim PromptT As New Prompt
            wWindow.Style = Application.Current.Resources("C1WindowStyle")
            wWindow.Header = MsgT1
            ' The Prompt is given its hosting window through W before being set as the window
            ' content.
            PromptT.W = wWindow
            PromptT.BT = "部门ID:"
            ' The DID value read from the row goes into NR, with BT as its label text.
            PromptT.NR = sdr("DID")
            wWindow.Content = PromptT
            wWindow.ShowMaximizeButton = False
            wWindow.ShowMinimizeButton = False
            wWindow.IsResizable = False
            wWindow.CenterOnScreen()
            wWindow.ShowModal()
        End If
    End Sub

    Private Sub B_Dept_Input_Click(sender As Object, e As RoutedEventArgs) Handles B_Dept_Input.Click
        ' Type 4 routes the import to departments, and LoadDept runs when the window closes.
        ShowInput(4, "导入部门")
    End Sub

    ''' <summary>
    ''' Opens the Excel import window: Type 3 imports users (ChildOutput.InputUser), 4 departments
    ''' (InputDept). The window returns at once, so the list is reloaded when it closes.
    ''' </summary>
    Private Sub ShowInput(Type As Integer, Header As String)
        Dim W As New C1.WPF.C1Window
        Dim OT As New ChildOutput
        W.Style = Application.Current.Resources("C1WindowStyle")
        OT.Type = Type
        OT.W = W
        W.Width = 768
        W.Height = 450
        W.Content = OT
        W.ShowMaximizeButton = True
        W.ShowMinimizeButton = False
        W.Header = Header
        ' The lambda captures Type, so closing a user import reloads users and any other type
        ' reloads departments.
        AddHandler W.Closed, Sub(s1 As Object, e1 As EventArgs)
                                 If Type = 3 Then LoadUser() Else LoadDept()
                             End Sub
        W.CenterOnScreen()
        W.ShowModal()
    End Sub
#End Region
#Region "用户管理"
    ''' <summary>
    ''' Reloads the user list through LoadUsers. It does not depend on any department selection.
    ''' </summary>
    Private Sub B_Users_Refresh_Click(sender As Object, e As RoutedEventArgs) Handles B_Users_Refresh.Click
        LoadUsers()
    End Sub

#End Region

End Class
