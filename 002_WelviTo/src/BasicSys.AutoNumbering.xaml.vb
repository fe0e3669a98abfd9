' Handles the group and auto-numbering controls of this settings page. It picks, resets and saves
' a group icon, checks group edits and adds, and creates, edits and deletes auto-number
' definitions together with their discarded numbers. Most button handlers only check input and
' permission, then show a prompt whose callback (such as SaveAutoIDConfirm or NewAutoIDConfirm)
' does the work, so most database writes wait for confirmation. Every write here calls ClearCmdB,
' then uses the shared CmdB object, and an empty ErrMsg on the result is the only success test.
' Selecting a row in DataAutoID copies its fields into the edit controls, and the Text and Tag
' values of those controls are what later saves, deletes and permission checks read.
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports C1.WPF

Partial Public Class BasicSys
    Inherits Page

#Region "部件设置"
    '图标设置
    Private Sub GroupIco_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles GroupIco.MouseLeftButtonDown
        ' Only PNG and JPG files are offered, and only one can be picked.
        Dim FBT As New OpenFileDialog
        FBT.Filter = "图片文件(*.png,*.jpg)|*.png;*.jpg"
        FBT.Multiselect = False
        Try
            ' ShowDialog returns a Nullable(Of Boolean), so Cancel and closing the dialog both
            ' fail this test and leave the icon unchanged.
            If FBT.ShowDialog = True Then
                Dim bmp As New BitmapImage
                bmp.BeginInit()
                Using fs = FBT.OpenFile
                    ' OnLoad makes the bitmap decode the whole stream during EndInit, so the Using
                    ' block can close the file without the displayed image losing its data.
                    bmp.CacheOption = BitmapCacheOption.OnLoad
                    bmp.StreamSource = fs
                    bmp.EndInit()
                End Using
                ' The file is opened again to get its raw bytes. The bitmap is only for display,
                ' while the bytes kept in Tag are what B_GP_Click writes to the ICO column.
                Dim ImgStream = StreamToBytes(FBT.OpenFile)
                GroupIco.Source = bmp
                GroupIco.Tag = ImgStream
            End If
        Catch ex As Exception
            ' Each catch in this file adds its own E-code to MsgT3, so the message shows which
            ' step failed.
            C1MessageBox.Show(ex.Message, MsgT3 & "E1074", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '恢复默认图标
    Private Sub B_GC_Click(sender As Object, e As RoutedEventArgs) Handles B_GC.Click
        ' Restores the packaged default image. Clearing Tag means a later B_GP_Click stores the
        ' placeholder byte array instead of custom image bytes.
        GroupIco.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
        GroupIco.Tag = Nothing
    End Sub
    '分组图标更新
    Private Sub B_GP_Click(sender As Object, e As RoutedEventArgs) Handles B_GP.Click
        Try
            ClearCmdB()
            ' Only groups whose PID is '-2' get this icon. Applying it to every group goes through
            ' B_GA and ResetGroupIcoConfirm.
            CmdB.CommandText = "UPDATE SYS_GROUP SET ICO=@ICO WHERE PID='-2'"
            ' NonQuery mode runs the UPDATE and returns no rows.
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            If GroupIco.Tag IsNot Nothing Then
                CmdB.Parameters.AddWithValue("@ICO", GroupIco.Tag)
            Else
                ' New Byte(0) {} is a one-element array holding a single zero byte, so the column
                ' gets that value rather than NULL when no custom icon was picked.
                CmdB.Parameters.AddWithValue("@ICO", New Byte(0) {})
            End If
            Dim CmdR = CmdB.Execute
            ' No affected-row count is checked, so an update that matches no groups also reports
            ' success.
            If CmdR.ErrMsg = "" Then
                C1MessageBox.Show("更新图标成功！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(CmdR.ErrMsg, MsgT3 & "E1075", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1076", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '所有分组并使用此图标
    Private Sub B_GA_Click(sender As Object, e As RoutedEventArgs) Handles B_GA.Click
        Try
            ' Nothing is written here. The Yes/No answer is handed to the callback, which decides
            ' what happens.
            C1MessageBox.Show("是否将当前图标应用到所有分组？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf ResetGroupIcoConfirm)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1078", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '修改分组
    Private Sub B_Group_Edit_Click(sender As Object, e As RoutedEventArgs) Handles B_Group_Edit.Click
        ' An empty Tag on T_GroupNumber means no group record has been loaded for editing.
        If T_GroupNumber.Tag = "" Then
            C1MessageBox.Show("请选择需要修改的记录！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        ElseIf UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_GroupName.Tag <> UUID And B_Group_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限编辑选择的分组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' The number and name must be filled in and a parent chosen before the parent itself is
        ' checked.
        If T_GroupNumber.Text = "" Or T_GroupName.Text = "" Or T_GroupParent.SelectedIndex = -1 Then
            C1MessageBox.Show("分组编号或名称及上级分组不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' Compares the group's own ID in T_GroupNumber.Tag with the Tag of the chosen parent item.
        ' Only the direct self-parent case is caught here.
        If T_GroupNumber.Tag = T_GroupParent.SelectedItem.tag Then
            C1MessageBox.Show("上级分组不能是本身！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' SaveGroupConfirm receives the answer and performs the update.
            C1MessageBox.Show("是否要修改分组信息？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf SaveGroupConfirm)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1080", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '添加分组
    Private Sub B_Group_Add_Click(sender As Object, e As RoutedEventArgs) Handles B_Group_Add.Click
        ' Adding needs a parent selection, as editing does.
        If T_GroupNumber.Text = "" Or T_GroupName.Text = "" Or T_GroupParent.SelectedIndex = -1 Then
            C1MessageBox.Show("分组编号或名称及上级分组不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' AddGroupConfirm performs the insert after Yes. Unlike editing, adding has no
            ' ownership check.
            C1MessageBox.Show("是否要添加以下信息为新分组？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf AddGroupConfirm)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1082", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Recursive. Returns True if the chosen parent group (T_GroupParent.SelectedItem.Tag) appears
    ''' anywhere below PID in GroupTable. It ends only if the stored parent links contain no loop.
    ''' ED is a deferred query, so Count and each index scan the rows again.
    ''' </summary>
    Private Function GetXJFZ(PID As String) As Boolean
        ' Selects the direct children of PID, that is, the rows whose PID column equals the
        ' argument.
        Dim ED = From LT In Ds.Tables("GroupTable").Rows Where LT("PID") = PID
        For i = 1 To ED.Count
            ' A match on a child ends the search at once. Otherwise that child's whole subtree is
            ' searched before the next sibling. For example, with links A→B→C, calling with A when
            ' C is the chosen parent checks B, then recurses into B and finds C, so the result is
            ' True.
            If T_GroupParent.SelectedItem.Tag = ED(i - 1)("GID") Then
                Return True
            ElseIf GetXJFZ(ED(i - 1)("GID")) = True Then
                Return True
            End If
        Next
        Return False
    End Function
    '显示分组ID
    Private Sub ViewGroupID_Click(sender As Object, e As RoutedEventArgs) Handles ViewGroupID.Click
        ' Nothing happens when no row is selected.
        If DataGroup.SelectedIndex <> -1 Then
            ' The row is read from the grid's rows by SelectedIndex, and its GID is shown in a
            ' modal prompt.
            Dim rw As System.Data.Wpf.Sqlite.DataRow = DataGroup.Rows(DataGroup.SelectedIndex).DataItem
            Dim cw As New C1Window
            Dim py As Prompt = New Prompt
            cw.Style = Application.Current.Resources("C1WindowStyle")
            cw.Header = MsgT1
            ' The prompt gets the window, a heading and the GID. ShowModal then keeps the window
            ' on top until it is closed.
            py.W = cw
            py.BT = "分组ID:"
            py.NR = rw("GID")
            cw.Content = py
            ' The window has a fixed size, no minimize or maximize buttons, and is centred on
            ' screen.
            cw.ShowMaximizeButton = False
            cw.ShowMinimizeButton = False
            cw.IsResizable = False
            cw.CenterOnScreen()
            cw.ShowModal()
        End If
    End Sub
    '添加自动编号
    Private Sub B_ID_Add_Click(sender As Object, e As RoutedEventArgs) Handles B_ID_Add.Click
        ' Only the name is required. The prefix, date format, length and maximum are taken as they
        ' stand.
        If T_IDName.Text = "" Then
            C1MessageBox.Show("自动编号名称不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' NewAutoIDConfirm handles the answer and does the insert.
        C1MessageBox.Show("是否添加此自动编号？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf NewAutoIDConfirm)
    End Sub
    '修改自动编号
    Private Sub B_ID_Edit_Click(sender As Object, e As RoutedEventArgs) Handles B_ID_Edit.Click
        '检查编号
        If T_IDName.Text = "" Then
            C1MessageBox.Show("请填自动编号名称！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        '检查权限
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_IDSet.Tag <> UUID And B_ID_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限编辑选择的自动编号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' Saving goes through SaveAutoIDConfirm only after the user confirms.
        C1MessageBox.Show("是否修改此自动编号,修改自动编号将清除废号？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf SaveAutoIDConfirm)
    End Sub
    '保存自动编号
    Private Sub SaveAutoID()
        Try
            ClearCmdB()
            CmdB.CommandText = "A"
            ' In Transaction mode, the items added to CmdB.Transaction are sent as one execution:
            ' the UPDATE first, then the DELETE.
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Transaction
            Dim TI As New System.Data.Wpf.Sqlite.TransactionItem
            TI.CommandText = "UPDATE SYS_AUTOID SET NAME=@NAME,IDSET=@IDSET,IDDATE=@IDDATE,IDLEN=@IDLEN,IDMAX=@IDMAX,ISAGAIN=@ISAGAIN WHERE AID=@AID"
            TI.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            TI.Parameters.Clear()
            TI.Parameters.AddWithValue("@NAME", T_IDName.Text)
            TI.Parameters.AddWithValue("@IDSET", T_IDSet.Text)
            TI.Parameters.AddWithValue("@IDDATE", T_IDDate.Text)
            TI.Parameters.AddWithValue("@IDLEN", T_IDLen.Value)
            TI.Parameters.AddWithValue("@IDMAX", T_IDMax.Value)
            TI.Parameters.AddWithValue("@ISAGAIN", C_IDIsAgain.IsChecked)
            ' The AID comes from T_IDName.Tag, which is set when a row is selected. If Tag is
            ' Nothing, ToString throws and the catch below reports E1054.
            TI.Parameters.AddWithValue("@AID", T_IDName.Tag.ToString)
            CmdB.Transaction.Add(TI)
            Dim TX As New System.Data.Wpf.Sqlite.TransactionItem
            ' Removes every SYS_AGAINID row for this AID, which is the clearing of discarded
            ' numbers that the confirm prompt warns about.
            TX.CommandText = "DELETE FROM SYS_AGAINID WHERE AID=@AID"
            TX.Parameters.AddWithValue("@AID", T_IDName.Tag)
            TX.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.Transaction.Add(TX)
            Dim CmdR = CmdB.Execute
            If CmdR.ErrMsg = "" Then
                C1MessageBox.Show("修改自动编号完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                UserLog("修改编号", T_IDName.Tag)
                ' Reloading makes the grid show the saved values.
                LoadAutoID()
            Else
                C1MessageBox.Show(CmdR.ErrMsg, MsgT3 & "E1053", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1054", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '新自动编号
    Private Sub NewAutoID()
        Try
            ClearCmdB()
            ' SEQ is computed inside the INSERT as MAX(SEQ)+1, or 1 when the table is empty. For
            ' example, existing SEQ values 1 to 5 give 6.
            CmdB.CommandText = "INSERT INTO SYS_AUTOID(AID,NAME,IDSET,IDDATE,IDLEN,IDMAX,ISAGAIN,SEQ,ADDUID) VALUES(@AID,@NAME,@IDSET,@IDDATE,@IDLEN,@IDMAX,@ISAGAIN,(SELECT CASE WHEN MAX(SEQ) IS NULL THEN 1 ELSE MAX(SEQ) +1 END FROM SYS_AUTOID),@ADDUID)"
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            ' Each new definition gets a fresh GUID as its AID.
            CmdB.Parameters.AddWithValue("@AID", System.Guid.NewGuid.ToString)
            CmdB.Parameters.AddWithValue("@NAME", T_IDName.Text)
            CmdB.Parameters.AddWithValue("@IDSET", T_IDSet.Text)
            CmdB.Parameters.AddWithValue("@IDDATE", T_IDDate.Text)
            CmdB.Parameters.AddWithValue("@IDLEN", T_IDLen.Value)
            CmdB.Parameters.AddWithValue("@IDMAX", T_IDMax.Value)
            ' ADDUID records the creator, and later permission checks compare it with UUID through
            ' T_IDSet.Tag.
            CmdB.Parameters.AddWithValue("@ADDUID", UUID)
            CmdB.Parameters.AddWithValue("@ISAGAIN", C_IDIsAgain.IsChecked)
            Dim CmdR = CmdB.Execute
            If CmdR.ErrMsg = "" Then
                C1MessageBox.Show("添加自动编号完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                UserLog("添加编号", T_IDName.Text)
                LoadAutoID()
            Else
                C1MessageBox.Show(CmdR.ErrMsg, MsgT3 & "E1055", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1056", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '删除自动编号
    Private Sub B_ID_Del_Click(sender As Object, e As RoutedEventArgs) Handles B_ID_Del.Click
        '检查选择
        If DataAutoID.SelectedItem Is Nothing Then
            C1MessageBox.Show("选择需要删除的自动编号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        '检查权限
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_IDSet.Tag <> UUID And B_ID_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限删除选择的自动编号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The AID is read before the prompt, so the lambda deletes the row that was selected
            ' at click time even if the selection changes while the box is open.
            Dim DT1 = DataAutoID.SelectedItem("AID").ToString
            ' This prompt uses OKCancel rather than YesNo, so the lambda tests for OK.
            C1MessageBox.Show("是否真的要删除选中的自动编号？", MsgT1, C1MessageBoxButton.OKCancel, C1MessageBoxIcon.Question,
                Sub(dy As MessageBoxResult)
                    If dy = MessageBoxResult.OK Then
                        ClearCmdB()
                        CmdB.CommandText = "A"
                        CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Transaction
                        Dim TI As New System.Data.Wpf.Sqlite.TransactionItem
                        TI.CommandText = "DELETE FROM SYS_AUTOID WHERE AID=@AID"
                        TI.Parameters.AddWithValue("@AID", DT1)
                        TI.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
                        ' The definition row and its discarded numbers are deleted by two items
                        ' sent in one Transaction execution.
                        CmdB.Transaction.Add(TI)
                        Dim TX As New System.Data.Wpf.Sqlite.TransactionItem
                        TX.CommandText = "DELETE FROM SYS_AGAINID WHERE AID=@AID"
                        TX.Parameters.AddWithValue("@AID", DT1)
                        TX.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
                        CmdB.Transaction.Add(TX)
                        Dim CmdR = CmdB.Execute
                        If CmdR.ErrMsg = "" Then
                            ' Logging and reloading happen before the success message is shown.
                            UserLog("删除编号", DT1)
                            LoadAutoID()
                            C1MessageBox.Show("删除自动编号完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                        Else
                            C1MessageBox.Show(CmdR.ErrMsg, MsgT3 & "E1057", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        End If
                    End If
                End Sub)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1058", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '刷新自动编号
    Private Sub B_ID_Refresh_Click(sender As Object, e As RoutedEventArgs) Handles B_ID_Refresh.Click
        LoadAutoID()
    End Sub
    '解锁废号
    Private Sub B_ID_AllLock_Click(sender As Object, e As RoutedEventArgs) Handles B_ID_AllLock.Click
        '检查选择
        If T_IDName.Tag Is Nothing Then
            ' The checks run in this order: a definition must be selected, DataAgain must hold at
            ' least one discarded number, and then permission is checked.
            C1MessageBox.Show("没有选择需要解锁废号的自动编号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        '检查废号
        If DataAgain.Rows.Count = 0 Then
            C1MessageBox.Show("没有废号，不需要全部解锁！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        '检查权限
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_IDSet.Tag <> UUID And B_ID_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限解锁废号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' UnlockAllAgainIDConfirm does the unlocking after Yes.
        C1MessageBox.Show("是否解锁全部废号？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf UnlockAllAgainIDConfirm)
    End Sub
    '删除全部废号
    Private Sub B_ID_AllDel_Click(sender As Object, e As RoutedEventArgs) Handles B_ID_AllDel.Click
        '检查选择
        If T_IDName.Tag Is Nothing Then
            ' The checks match the unlock handler: selection first, then discarded numbers, then
            ' permission.
            C1MessageBox.Show("没有选择需要删除废号的自动编号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        '检查废号
        If DataAgain.Rows.Count = 0 Then
            C1MessageBox.Show("没有废号，不需要全部删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        '检查权限
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_IDSet.Tag <> UUID And B_ID_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限删除废号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' DeleteAllAgainIDConfirm does the deletion after Yes.
        C1MessageBox.Show("是否删除全部废号？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf DeleteAllAgainIDConfirm)
    End Sub

    '编号设置
    Private Sub SetExample()
        ' If any of these controls is not yet created, the example text is left unchanged.
        If T_IDDate IsNot Nothing AndAlso T_IDMax IsNot Nothing AndAlso T_IDLen IsNot Nothing Then
            ' A date format of "无" means the number has no date part.
            If T_IDDate.Text = "无" Then
                ' The maximum is formatted with the pattern GetZero builds from the length. With a
                ' pattern such as "0000", a maximum of 7 becomes 0007, so prefix AB gives AB0007.
                ExampleID.Text = "编号示例：" & T_IDSet.Text & Format(T_IDMax.Value, GetZero(CInt(T_IDLen.Value)))
            Else
                ' With a date format, the current time formatted by T_IDDate.Text goes between the
                ' prefix and the padded number.
                ExampleID.Text = "编号示例：" & T_IDSet.Text & Format(Now, T_IDDate.Text) & Format(T_IDMax.Value, GetZero(CInt(T_IDLen.Value)))
            End If
        End If
    End Sub
    '自动编号行头
    Private Sub DataAutoID_LoadedRowHeaderPresenter(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles DataAutoID.LoadedRowHeaderPresenter
        Dim xx As New TextBlock
        ' The row header shows a 1-based position, so index 0 shows 1.
        xx.Text = (e.Row.Index + 1).ToString
        xx.VerticalAlignment = VerticalAlignment.Center
        xx.HorizontalAlignment = HorizontalAlignment.Center
        e.Row.HeaderPresenter.Content = xx
    End Sub
    '自动编号列表选定
    Private Sub DataAutoID_SelectionChanged(sender As Object, e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs) Handles DataAutoID.SelectionChanged
        Try
            ' Only the first added row is read. Its AID goes to T_IDName.Tag and its creator to
            ' T_IDSet.Tag, which later edits, deletes and permission checks rely on.
            T_IDName.Tag = e.AddedRanges.Rows(0).DataItem("AID").ToString
            T_IDName.Text = e.AddedRanges.Rows(0).DataItem("NAME").ToString
            T_IDSet.Text = e.AddedRanges.Rows(0).DataItem("IDSET").ToString
            T_IDSet.Tag = e.AddedRanges.Rows(0).DataItem("ADDUID").ToString
            T_IDDate.Text = e.AddedRanges.Rows(0).DataItem("IDDATE").ToString
            ' Numeric columns go through a string and CDbl before being assigned to the numeric
            ' controls.
            T_IDLen.Value = CDbl(e.AddedRanges.Rows(0).DataItem("IDLEN").ToString)
            T_IDMax.Value = CDbl(e.AddedRanges.Rows(0).DataItem("IDMAX").ToString)
            C_IDIsAgain.IsChecked = CBool(e.AddedRanges.Rows(0).DataItem("ISAGAIN"))
            ' Loads the discarded-number list for the selected AID. If any earlier step throws,
            ' for example when the change adds no row, the empty catch leaves the fields as they
            ' were set up to that point.
            LoadAgainID(T_IDName.Tag.ToString)
        Catch ex As Exception
        End Try
    End Sub

#End Region


End Class
