' Handles the user page's edit and delete buttons and numbers the rows of the user grid. An edit
' first passes guard checks on the selection, permissions and form fields, then a query for a
' clashing login name. Only a Yes in the confirmation box reaches EditUser, which writes the row
' and then calls UsersLink to rebuild the user's group links. Every database step goes through the
' shared CmdB object, which each method resets with ClearCmdB before setting its text, type and
' parameters. Results come back as a DbCommandExecuteResult: an empty ErrMsg means success, and
' otherwise the message is shown with a numbered error code.
Imports C1.WPF
Imports C1.WPF.Core
Imports C1.WPF.DataGrid
Imports C1.WPF.DateTimeEditors
Imports System.Data.SqlClient
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class BasicSys
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Apart from the selection check, the edit reads the user from the form fields and their Tags,
    ''' and T_UserName.Tag supplies the UUID of the row to update.
    ''' </summary>
    Private Sub B_User_Edit_Click(sender As Object, e As RoutedEventArgs) Handles B_User_Edit.Click
        If DataUser.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要修改的用户！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' The edit is refused only when all three hold: the current UUID is not the fixed value,
        ' T_LoginName.Tag differs from the current UUID, and B_User_Refresh.Tag is set. VB's And
        ' evaluates every operand, so each comparison runs even after an earlier one is False.
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_LoginName.Tag <> UUID And B_User_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限编辑选择的用户！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        If T_UserName.Text = "" Then
            C1MessageBox.Show("请填写用户姓名！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        If T_Password.Password = "" Then
            C1MessageBox.Show("请填写用户密码！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If

        ' Login names that contain a quote, an equals sign, a parenthesis or " OR " in any case
        ' are rejected. For example, "a or b" upper-cases to "A OR B" and fails, while "ORACLE"
        ' has no surrounding spaces and passes.
        If (T_LoginName.Text.IndexOf("'") >= 0 Or T_LoginName.Text.IndexOf("=") >= 0 Or _
            T_LoginName.Text.IndexOf("(") >= 0 Or T_LoginName.Text.IndexOf(")") >= 0 Or _
            T_LoginName.Text.ToUpper.IndexOf(" OR ") >= 0) Then
            C1MessageBox.Show("用户名不符合规则！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If

        If TreeUser.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择所属部门！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If

        ' Only a session whose UUID is the fixed value may edit the user whose T_UserName.Tag
        ' equals that same value.
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_UserName.Tag = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
            C1MessageBox.Show("不能修改超级管理员！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If

        ' Mobile and e-mail are required only when VerID is 3 and the sync box is ticked; for any
        ' other VerID, IsSync is not looked at here.
        If VerID = 3 Then
            If IsSync.IsChecked And (T_Mobile.Text = "" Or T_EMail.Text = "") Then
                C1MessageBox.Show("同步微信企业号的用户，手机号码及电子邮件必须填写！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
        End If

        Try
            ClearCmdB()
            ' The UUID<>@UUID condition leaves out the edited user's own row. Keeping the same
            ' login name therefore passes, and only another user with an identical name counts as
            ' a clash.
            CmdB.CommandText = "SELECT UUID FROM SYS_VIEW_USER WHERE LOGINNAME=@LOGINNAME And UUID<>@UUID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@LOGINNAME", T_LoginName.Text)
            CmdB.Parameters.AddWithValue("@UUID", Convert.ToString(T_UserName.Tag))
            Dim ExecResult As DbCommandExecuteResult = CmdB.Execute
            If ExecResult.ErrMsg = "" Then
                If ExecResult.ReaderResult.Rows.Count > 0 Then
                    C1MessageBox.Show("用户名已经存在，用户名不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    ' The update waits for the answer, and EditUser receives the chosen button.
                    C1MessageBox.Show("是否真的要修改选中的用户？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf EditUser)
                End If
            Else
                C1MessageBox.Show(ExecResult.ErrMsg, MsgT3 & "E1065", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1066", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub EditUser(ByVal Type As Integer)
        ' Any answer other than Yes leaves the database untouched.
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            CmdB.CommandText = "UPDATE SYS_USER SET DID=@DID,USERNAME=@USERNAME,LOGINNAME=@LOGINNAME,USERPASS=@USERPASS," & _
                                "USERMOBILE=@USERMOBILE,USEREMAIL=@USEREMAIL,ISENABLE=@ISENABLE," & _
                                "CUSTOMTEXT1=@CUSTOMTEXT1,CUSTOMTEXT2=@CUSTOMTEXT2,CUSTOMTEXT3=@CUSTOMTEXT3,CUSTOMTEXT4=@CUSTOMTEXT4,CUSTOMTEXT5=@CUSTOMTEXT5," & _
                                "CUSTOMINT1=@CUSTOMINT1,CUSTOMINT2=@CUSTOMINT2,CUSTOMDATE1=@CUSTOMDATE1,CUSTOMDATE2=@CUSTOMDATE2,ISRL=@ISRL,USERLOCK=@USERLOCK,ISAPP=@ISAPP,ISSYNC=@ISSYNC " & _
                                "WHERE UUID=@UUID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@DID", CType(TreeUser.SelectedItem, FrameworkElement).Tag)
            CmdB.Parameters.AddWithValue("@USERNAME", T_UserName.Text)
            CmdB.Parameters.AddWithValue("@LOGINNAME", T_LoginName.Text)
            ' The stored password is derived from the login name joined to the password: login
            ' "amy" with password "x1" encrypts "amyx1". A new login name therefore changes the
            ' stored value, and the password field, required above, is re-encrypted on every edit.
            CmdB.Parameters.AddWithValue("@USERPASS", Encrypt(T_LoginName.Text & T_Password.Password, ""))
            CmdB.Parameters.AddWithValue("@USERMOBILE", T_Mobile.Text)
            CmdB.Parameters.AddWithValue("@USEREMAIL", T_EMail.Text)
            CmdB.Parameters.AddWithValue("@ISENABLE", IsEnable.IsChecked)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT1", T_CustomText1.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT2", T_CustomText2.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT3", T_CustomText3.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT4", T_CustomText4.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT5", T_CustomText5.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMINT1", T_CustomInt1.Value)
            CmdB.Parameters.AddWithValue("@CUSTOMINT2", T_CustomInt2.Value)
            ' An empty date picker is saved as 1 January 1900 rather than as null, and the second
            ' custom date below is handled the same way.
            If T_CustomDate1.DateTime Is Nothing Then
                CmdB.Parameters.AddWithValue("@CUSTOMDATE1", CDate("1900-1-1"))
            Else
                CmdB.Parameters.AddWithValue("@CUSTOMDATE1", T_CustomDate1.DateTime)
            End If
            If T_CustomDate2.DateTime Is Nothing Then
                CmdB.Parameters.AddWithValue("@CUSTOMDATE2", CDate("1900-1-1"))
            Else
                CmdB.Parameters.AddWithValue("@CUSTOMDATE2", T_CustomDate2.DateTime)
            End If
            CmdB.Parameters.AddWithValue("@ISRL", IsRL.IsChecked)
            CmdB.Parameters.AddWithValue("@USERLOCK", IsLock.IsChecked)
            CmdB.Parameters.AddWithValue("@ISAPP", IsAPP.IsChecked)
            CmdB.Parameters.AddWithValue("@ISSYNC", IsSync.IsChecked)
            CmdB.Parameters.AddWithValue("@UUID", Convert.ToString(T_UserName.Tag))
            Dim ExecResult As DbCommandExecuteResult = CmdB.Execute
            If ExecResult.ErrMsg = "" Then
                ' UsersLink shows its own error and returns nothing, so the log entry, the reload
                ' and the completion message follow even if rebuilding the links fails.
                UsersLink(T_UserName.Tag)
                UserLog("修改用户", T_UserName.Tag)
                LoadUser()
                C1MessageBox.Show("修改用户完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(ExecResult.ErrMsg, MsgT3 & "E1067", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Replaces all group links of the given user with one delete of the old rows, then one insert
    ''' for each ticked CheckBox in ListUsers, whose Tag holds the group id. All of these are queued
    ''' in CmdB.Transaction and sent with a single Execute. With three groups and two ticked, the
    ''' batch holds one delete and two inserts; with none ticked, only the delete runs and the user
    ''' ends with no links. Inside this method, the parameter UUID hides the page's UUID field.
    ''' </summary>
    Private Sub UsersLink(ByVal UUID As String)
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        Dim TA1 As New TransactionItem
        TA1.CommandText = "DELETE FROM SYS_USERS_LINK WHERE UUID = '" & UUID & "'"
        TA1.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(TA1)
        For i = 1 To ListUsers.Items.Count
            ' Each item of ListUsers is expected to be a CheckBox. The loop counts from 1, so the
            ' item index is i - 1.
            Dim CB As CheckBox = ListUsers.Items(i - 1)
            If CB.IsChecked Then
                Dim TA As New TransactionItem
                TA.CommandText = "INSERT INTO SYS_USERS_LINK(UUID,UGID) VALUES('" + UUID + "','" + CB.Tag + "')"
                TA.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(TA)
            End If
        Next
        Dim ExecResult As DbCommandExecuteResult = CmdB.Execute
        If ExecResult.ErrMsg <> "" Then
            C1MessageBox.Show(ExecResult.ErrMsg, MsgT3 & "E1112", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub B_User_Del_Click(sender As Object, e As RoutedEventArgs) Handles B_User_Del.Click
        If DataUser.SelectedItem Is Nothing Then
            C1MessageBox.Show("选择需要删除的用户！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' Deleting uses the same permission rule as editing.
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_LoginName.Tag <> UUID And B_User_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限删除选择的用户！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' Unlike the edit check, this one makes no exception for a session holding the fixed UUID,
        ' so the user with that UUID can never be deleted from here, whoever is logged in.
        If T_UserName.Tag = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
            C1MessageBox.Show("超级管理员不能被删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The deletion itself happens in UserDeleteReturnResult, and only after the user confirms.
            C1MessageBox.Show("是否真的要删除选中的用户？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf UserDeleteReturnResult)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1069", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Row headers show 1-based positions, so the row at index 0 displays "1".
    ''' </summary>
    Private Sub DataUser_LoadedRowHeaderPresenter(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles DataUser.LoadedRowHeaderPresenter
        Dim l As New TextBlock
        l.Text = (e.Row.Index + 1).ToString
        l.VerticalAlignment = Windows.VerticalAlignment.Center
        l.HorizontalAlignment = Windows.HorizontalAlignment.Center
        e.Row.HeaderPresenter.Content = l
    End Sub
End Class
