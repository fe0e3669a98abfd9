Imports C1.WPF
Imports System.Data.Wpf.Sqlite

''' <summary>
''' Changes the logged-in user's own password. USERPASS holds Encrypt of the login name followed
''' by the password, as ChildLogin checks it.
''' </summary>
Partial Public Class Password
    Inherits System.Windows.Controls.UserControl
    Public W As C1Window

    Private Sub Password_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        T_OldPass.Focus()
    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        ' The login refuses an empty password box, so an empty new password would lock the user out.
        If T_NewPass.Password = "" Then
            C1MessageBox.Show("请填写用户密码！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_NewPass.Password <> T_NewPass2.Password Then
            C1MessageBox.Show("两次输入的新密码不一致！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        '密码长度（系统设置）
        If T_NewPass.Password.Length < PassLen Then
            C1MessageBox.Show("新密码长度不能少于" & PassLen & "位！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ClearCmdB()
        CmdB.CommandText = "SELECT UUID FROM SYS_USER WHERE UUID=@UUID AND USERPASS=@USERPASS"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.AddWithValue("@UUID", UUID)
        CmdB.Parameters.AddWithValue("@USERPASS", Encrypt(UserLogin & T_OldPass.Password, ""))
        Dim RS As DbCommandExecuteResult = CmdB.Execute
        If RS.ErrMsg <> "" Then
            C1MessageBox.Show(RS.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        If RS.ReaderResult.Rows.Count = 0 Then
            C1MessageBox.Show("原密码错误！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_USER SET USERPASS=@USERPASS WHERE UUID=@UUID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Parameters.AddWithValue("@USERPASS", Encrypt(UserLogin & T_NewPass.Password, ""))
        CmdB.Parameters.AddWithValue("@UUID", UUID)
        RS = CmdB.Execute
        If RS.ErrMsg = "" Then
            UserLog(Application.Current.Resources("C_Pass008"), UUID)
            C1MessageBox.Show("密码修改成功！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            W.Close()
        Else
            C1MessageBox.Show(RS.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub
End Class
