Imports C1.WPF.DataGrid
Imports C1.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Partial Public Class BasicSys
    Inherits System.Windows.Controls.Page

    Private Sub DataUser_SelectionChanged(sender As Object, e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs) Handles DataUser.SelectionChanged
        Try
            If e.AddedRanges.Rows.Count > 0 Then
                If e.AddedRanges.Rows(0).DataItem("UUID").ToString = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then IsRL.IsEnabled = False : IsLock.IsEnabled = False Else IsRL.IsEnabled = True : IsLock.IsEnabled = True
                T_Mobile.Text = ""
                T_EMail.Text = ""
                IsEnable.IsChecked = False
                IsRL.IsChecked = True
                IsAPP.IsChecked = True
                T_CustomText1.Text = ""
                T_CustomText2.Text = ""
                T_CustomText3.Text = ""
                T_CustomText4.Text = ""
                T_CustomText5.Text = ""
                T_CustomInt1.Value = 0
                T_CustomInt2.Value = 0
                T_CustomDate1.DateTime = Now
                T_CustomDate2.DateTime = Now
                If e.AddedRanges.Rows(0).DataItem("UUID") IsNot Nothing Then T_UserName.Tag = e.AddedRanges.Rows(0).DataItem("UUID").ToString
                If e.AddedRanges.Rows(0).DataItem("ADDUID") IsNot Nothing Then T_LoginName.Tag = e.AddedRanges.Rows(0).DataItem("ADDUID").ToString
                If e.AddedRanges.Rows(0).DataItem("USERNAME") IsNot Nothing Then T_UserName.Text = e.AddedRanges.Rows(0).DataItem("USERNAME").ToString
                If e.AddedRanges.Rows(0).DataItem("LOGINNAME") IsNot Nothing Then T_LoginName.Text = e.AddedRanges.Rows(0).DataItem("LOGINNAME").ToString
                If e.AddedRanges.Rows(0).DataItem("USERPASS") IsNot Nothing Then Dim s As String = Decrypt(e.AddedRanges.Rows(0).DataItem("USERPASS").ToString, "") : T_Password.Password = Microsoft.VisualBasic.Right(s, s.Length - T_LoginName.Text.Length)
                If e.AddedRanges.Rows(0).DataItem("USERMOBILE") IsNot Nothing Then T_Mobile.Text = e.AddedRanges.Rows(0).DataItem("USERMOBILE").ToString
                If e.AddedRanges.Rows(0).DataItem("USEREMAIL") IsNot Nothing Then T_EMail.Text = e.AddedRanges.Rows(0).DataItem("USEREMAIL").ToString
                If e.AddedRanges.Rows(0).DataItem("ISENABLE") IsNot Nothing Then IsEnable.IsChecked = e.AddedRanges.Rows(0).DataItem("ISENABLE").ToString
                If e.AddedRanges.Rows(0).DataItem("USERLOCK") IsNot Nothing Then IsLock.IsChecked = e.AddedRanges.Rows(0).DataItem("USERLOCK").ToString
                If e.AddedRanges.Rows(0).DataItem("ISRL") IsNot Nothing Then IsRL.IsChecked = e.AddedRanges.Rows(0).DataItem("ISRL").ToString
                If e.AddedRanges.Rows(0).DataItem("ISAPP") IsNot Nothing Then IsAPP.IsChecked = e.AddedRanges.Rows(0).DataItem("ISAPP").ToString
                If e.AddedRanges.Rows(0).DataItem("ISSYNC") IsNot Nothing Then IsSync.IsChecked = e.AddedRanges.Rows(0).DataItem("ISSYNC").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT1") IsNot Nothing Then T_CustomText1.Text = e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT1").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT2") IsNot Nothing Then T_CustomText2.Text = e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT2").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT3") IsNot Nothing Then T_CustomText3.Text = e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT3").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT4") IsNot Nothing Then T_CustomText4.Text = e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT4").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT5") IsNot Nothing Then T_CustomText5.Text = e.AddedRanges.Rows(0).DataItem("CUSTOMTEXT5").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMINT1") IsNot Nothing Then T_CustomInt1.Value = e.AddedRanges.Rows(0).DataItem("CUSTOMINT1").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMINT2") IsNot Nothing Then T_CustomInt2.Value = e.AddedRanges.Rows(0).DataItem("CUSTOMINT2").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMDATE1") IsNot Nothing Then T_CustomDate1.DateTime = e.AddedRanges.Rows(0).DataItem("CUSTOMDATE1").ToString
                If e.AddedRanges.Rows(0).DataItem("CUSTOMDATE2") IsNot Nothing Then T_CustomDate2.DateTime = e.AddedRanges.Rows(0).DataItem("CUSTOMDATE2").ToString
                Dim RowsGroup = From Row In Ds.Tables("SYS_USERS_LINK").Rows Where Row("UUID") = T_UserName.Tag
                For i As Integer = 1 To ListUsers.Items.Count : CType(ListUsers.Items(i - 1), CheckBox).IsChecked = False : Next
                If RowsGroup.Count > 0 Then
                    For i As Integer = 1 To RowsGroup.Count
                        For j As Integer = 1 To ListUsers.Items.Count
                            Dim xk As CheckBox = CType(ListUsers.Items(j - 1), CheckBox)
                            If xk.Tag = RowsGroup(i - 1)("UGID") Then xk.IsChecked = True : Exit For
                        Next
                    Next
                End If
                FindDept(CType(TreeUser.Items(0), C1TreeViewItem), e.AddedRanges.Rows(0).DataItem("DID").ToString)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Exit Sub
        End Try
    End Sub
    Sub FindDept(ByVal Tr As C1.WPF.C1TreeViewItem, ByVal DID As String)
        If Tr.Tag = DID Then Tr.IsSelected = True : Exit Sub
        For i As Integer = 1 To Tr.Items.Count : FindDept(CType(Tr.Items(i - 1), C1.WPF.C1TreeViewItem), DID) : Next
    End Sub
    Private Sub B_User_Clear_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_User_Clear.Click
        T_UserName.Tag = Nothing : T_LoginName.Tag = Nothing : T_UserName.Text = "" : T_LoginName.Text = "" : T_Password.Password = "" : T_Mobile.Text = "" : T_EMail.Text = ""
        IsEnable.IsChecked = True : IsRL.IsChecked = True : IsLock.IsChecked = False
        T_CustomText1.Text = "" : T_CustomText2.Text = "" : T_CustomText3.Text = "" : T_CustomText4.Text = "" : T_CustomText5.Text = ""
        T_CustomInt1.Value = 0 : T_CustomInt2.Value = 0
        T_CustomDate1.DateTime = Now : T_CustomDate2.DateTime = Now
        For i As Integer = 1 To ListUsers.Items.Count : CType(ListUsers.Items(i - 1), CheckBox).IsChecked = False : Next
        DataUser.SelectedIndex = -1
    End Sub
    Private Sub B_User_Refresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_User_Refresh.Click
        LoadUser()
    End Sub
    Private Function GetErrcode(ByVal x As String) As String
        Dim y As String = ""
        x = x.Replace("mobile existed", "手机号码已经存在于用户")
        x = x.Replace("email existed in user", "电子邮件已经存在于用户")
        If x = "invalid email" Then
            y = "电子邮件地址不正确！"
        ElseIf x = "invalid corpid" Then
            y = "CorpID 不正确！"
        ElseIf x = "invalid credential" Then
            y = "Secret 不正确！"
        ElseIf x = "invalid userid" Then
            y = "用户名格式无效，不能同步到微信公众号！"
        ElseIf x = "no privilege to access/modify contact/party/agent " Then
            y = "代理配置工具中可能没有设置通讯录Secret！"
        Else
            y = x
        End If
        Return y
    End Function
    Private Sub B_User_Input_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_User_Input.Click
        ShowInput(3, "导入人员")
    End Sub
    Private Sub B_User_Purview_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_User_Purview.Click
        If DataUser.SelectedItem Is Nothing Then C1MessageBox.Show("请选择设置权限的用户！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Exit Sub
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_UserName.Tag = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then C1MessageBox.Show("不能修改超级管理员权限！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Exit Sub
        Dim W = New C1.WPF.C1Window, CP = New ChildPurview
        W.Style = Application.Current.Resources("C1WindowStyle") : CP.UGID = DataUser.SelectedItem.Item("UUID").ToString : CP.IsBrUser = B_User_Refresh.Tag
        CP.TYPE = 0 : CP.W = W : W.Content = CP : W.ShowMaximizeButton = False : W.ShowMinimizeButton = False : W.IsResizable = False
        W.Header = "用户权限设置" : W.CenterOnScreen() : AddHandler W.Closed, Sub(s1 As Object, e1 As EventArgs)
                                                                 If s1.Tag IsNot Nothing Then LoadUser()
                                                             End Sub : W.ShowModal()
    End Sub
    Private Sub B_User_Data_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_User_Data.Click
        OutputExcel(DataUser, "用户")
    End Sub
    Private Sub T_Find_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles T_Find.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then
            aa.Filter = ""
            DataUser.FiltersCombination = Nothing
            aa.Filter = T_Find.Text
        End If
    End Sub
    Private Sub DataUser_FilterOpened(sender As Object, e As DataGridColumnValueEventArgs(Of IDataGridFilter)) Handles DataUser.FilterOpened
        DataUser.FiltersCombination = 1
    End Sub
    Private Sub IsUserLock_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles IsUserLock.Click
        If IsUserLock.IsChecked = True Then IsAdminLock.IsEnabled = True Else IsAdminLock.IsEnabled = False
    End Sub
    Private Sub ViewUserID_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ViewUserID.Click
        If DataUser.SelectedIndex <> -1 Then
            Dim vw As System.Data.Wpf.Sqlite.DataRow = DataUser.Rows(DataUser.SelectedIndex).DataItem
            Dim W = New C1.WPF.C1Window, PP As New Prompt
            W.Style = Application.Current.Resources("C1WindowStyle") : W.Header = MsgT1
            PP.W = W : PP.BT = "用户ID:" : PP.NR = vw.Item("UUID") : W.Content = PP
            W.ShowMaximizeButton = False : W.ShowMinimizeButton = False : W.IsResizable = False : W.CenterOnScreen()
            W.ShowModal()
        End If
    End Sub
    Private Sub B_Group_Refresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Group_Refresh.Click
        LoadTreeGroup()
    End Sub
    Private Sub TreeGroup_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles TreeGroup.SelectionChanged
        If TreeGroup.SelectedItem IsNot Nothing Then LoadGroup(TreeGroup.SelectedItem.Tag)
    End Sub
    Private Sub B_Group_Del_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Group_Del.Click
        If DataGroup.SelectedItem Is Nothing Then C1MessageBox.Show("选择需要删除的分组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Exit Sub
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_GroupName.Tag <> UUID And B_Group_Refresh.Tag IsNot Nothing Then C1MessageBox.Show("没有权限删除选择的分组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Exit Sub
        Try
            C1MessageBox.Show("是否要删除选中的分组？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(x) DeleteGroupConfirm(x))
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1073", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub
    Private Sub DataGroup_LoadedRowHeaderPresenter(ByVal sender As Object, ByVal e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles DataGroup.LoadedRowHeaderPresenter
        Dim bd As New TextBlock
        bd.Text = (e.Row.Index + 1).ToString()
        bd.VerticalAlignment = Windows.VerticalAlignment.Center : bd.HorizontalAlignment = Windows.HorizontalAlignment.Center
        CType(e.Row.HeaderPresenter, ContentControl).Content = bd
    End Sub
    Private Sub DataGroup_SelectionChanged(ByVal sender As Object, ByVal e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs) Handles DataGroup.SelectionChanged
        Try
            If e.AddedRanges.Rows.Count = 0 Then Exit Sub
            For i As Integer = 1 To T_GroupParent.Items.Count
                If e.AddedRanges.Rows(0).DataItem("PID").ToString = T_GroupParent.Items(i - 1).Tag Then T_GroupParent.SelectedIndex = i - 1 : Exit For
            Next
            T_GroupNumber.Tag = e.AddedRanges.Rows(0).DataItem("GID").ToString
            T_GroupName.Tag = e.AddedRanges.Rows(0).DataItem("ADDUID").ToString
            T_GroupNumber.Text = e.AddedRanges.Rows(0).DataItem("GROUPNUMBER").ToString
            T_GroupName.Text = e.AddedRanges.Rows(0).DataItem("GROUPNAME").ToString
            T_MaxNum.Value = e.AddedRanges.Rows(0).DataItem("MAXID")
            IsExpanded.IsChecked = e.AddedRanges.Rows(0).DataItem("ISEXPANDED").ToString
            IsGModule.IsChecked = e.AddedRanges.Rows(0).DataItem("ISMODULE").ToString
            If e.AddedRanges.Rows(0).DataItem("REMARK") Is Nothing Then T_GroupRemark.Text = "" Else T_GroupRemark.Text = e.AddedRanges.Rows(0).DataItem("REMARK").ToString
            '读取图标
            GroupIco.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
            Dim bi As New BitmapImage, br As Byte()
            br = e.AddedRanges.Rows(0).DataItem.Item("ICO") : If br IsNot Nothing Then If br.Length > 1 Then bi.BeginInit() : bi.StreamSource = New IO.MemoryStream(br) : bi.EndInit() : GroupIco.Source = bi : GroupIco.Tag = br
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Exit Sub
        End Try
    End Sub
End Class
