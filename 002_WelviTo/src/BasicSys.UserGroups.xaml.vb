' Handles the user-group tab of the BasicSys page: a grid of groups, text boxes for editing one
' group, and buttons to add, edit, delete, set permissions and link users. Selecting a grid row
' copies its values into the text boxes, and it stores the group's UGID in T_UsersName.Tag and its
' creator's ADDUID in T_UsersSeq.Tag; the edit and delete paths read those tags later. Each write
' path checks its input first, then asks the user through a C1MessageBox whose callback receives
' the answer and runs the SQL. All database work goes through the shared CmdB command, so each
' step resets it with ClearCmdB and clears its parameters before use.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports C1.C1Excel
Imports C1.WPF

Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear
Imports Newtonsoft.Json
Imports System.Windows.Markup
Imports C1.WPF.DateTimeEditors


Partial Public Class BasicSys
    Inherits Page

    Private Sub DataUsers_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs) Handles DataUsers.SelectionChanged
        ' If the new selection has no added rows, Rows(0) throws and the remaining lines are
        ' skipped. Clearing the fields and the Seq tag first means such a failure leaves blank
        ' fields rather than the previous row's data.
        On Error Resume Next
        T_UsersSeq.Text = ""
        T_UsersName.Text = ""
        T_UsersRemark.Text = ""
        T_UsersSeq.Tag = Nothing
        ' The UGID kept in this tag is the key used by the edit duplicate check and by the UPDATE
        ' in EditUsers.
        T_UsersName.Tag = e.AddedRanges.Rows(0).DataItem("UGID").ToString
        ' The creator's id kept in this tag is compared with the current UUID in the edit and
        ' delete permission checks.
        T_UsersSeq.Tag = e.AddedRanges.Rows(0).DataItem("ADDUID").ToString
        T_UsersSeq.Text = e.AddedRanges.Rows(0).DataItem("SEQ").ToString
        T_UsersName.Text = e.AddedRanges.Rows(0).DataItem("USERSNAME").ToString
        T_UsersRemark.Text = e.AddedRanges.Rows(0).DataItem("USERSREMARK").ToString


    End Sub
    Private Sub B_Users_Add_Click(sender As Object, e As RoutedEventArgs) Handles B_Users_Add.Click
        If T_UsersName.Text = "" Then
            C1MessageBox.Show("请填写用户组名称！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ClearCmdB()
            ' Group names must be unique. Any existing row with the same name stops the add before
            ' the confirmation is shown.
            CmdB.CommandText = "SELECT UGID FROM SYS_USERS WHERE USERSNAME=@USERSNAME"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@USERSNAME", T_UsersName.Text)
            If CmdB.Execute.ReaderResult.Rows.Count > 0 Then
                C1MessageBox.Show("用户组名称已经存在，不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            Else
                ' Nothing is inserted here. AddUsers runs as the dialog callback and receives the
                ' chosen button as an Integer.
                C1MessageBox.Show("是否真的要添加用户组？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf AddUsers)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E1103", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub AddUsers(Type As Integer)
        ' Any answer other than Yes leaves the database and the fields unchanged.
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            CmdB.CommandText = "INSERT INTO SYS_USERS(UGID,SEQ,USERSNAME,USERSREMARK,ADDUID) VALUES(@UGID,@SEQ,@USERSNAME,@USERSREMARK,@ADDUID)"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            ' A fresh GUID string becomes the new group's UGID, so keys never come from user
            ' input.
            CmdB.Parameters.AddWithValue("@UGID", Guid.NewGuid.ToString)
            ' SEQ is passed as the raw text of the box, with no numeric conversion here.
            CmdB.Parameters.AddWithValue("@SEQ", T_UsersSeq.Text)
            CmdB.Parameters.AddWithValue("@ADDUID", UUID)

            CmdB.Parameters.AddWithValue("@USERSNAME", T_UsersName.Text)
            CmdB.Parameters.AddWithValue("@USERSREMARK", T_UsersRemark.Text)
            Dim RL As DbCommandExecuteResult
            RL = CmdB.Execute
            ' Success is judged only by an empty ErrMsg on the result, not by an exception.
            If RL.ErrMsg = "" Then
                ' The log entry and the reset of the fields happen only after a successful insert.
                ' LoadUsers then refreshes the grid with the new group.
                UserLog("添加用户组", T_UsersName.Text)
                T_UsersSeq.Text = ""
                T_UsersName.Text = ""
                T_UsersRemark.Text = ""
                LoadUsers()
                C1MessageBox.Show("添加用户组完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(RL.ErrMsg, MsgT3 + "E1104", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub
    Private Sub B_Users_Edit_Click(sender As Object, e As RoutedEventArgs) Handles B_Users_Edit.Click
        Dim RL As DbCommandExecuteResult
        If DataUsers.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要修改的用户组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The edit is blocked only when all three conditions hold: the current UUID is not the
        ' fixed id written here, the selected group's ADDUID differs from it, and
        ' B_Users_Refresh.Tag is set. For example, when the Refresh tag is Nothing, any user may
        ' edit any group.
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_UsersSeq.Tag <> UUID And B_Users_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限编辑选择的用户组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If T_UsersName.Text = "" Then
            C1MessageBox.Show("请填写用户组名称！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ClearCmdB()
            ' The group's own UGID is excluded, so saving a group under its unchanged name passes.
            ' For example, renaming group A to "X" while group B is already named "X" returns B's
            ' row and stops the edit.
            CmdB.CommandText = "SELECT UGID FROM SYS_USERS WHERE USERSNAME=@USERSNAME And UGID<>@UGID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@USERSNAME", T_UsersName.Text)
            ' When no row has been selected into the tag, an empty string is used, so the query
            ' still runs with a valid parameter.
            CmdB.Parameters.AddWithValue("@UGID", CStr(If(T_UsersName.Tag, "")))
            RL = CmdB.Execute
            If RL.ErrMsg = "" Then
                If RL.ReaderResult.Rows.Count > 0 Then
                    C1MessageBox.Show("用户组已经存在，不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                Else
                    ' The UPDATE happens in EditUsers once the user answers the dialog.
                    C1MessageBox.Show("是否真的要修改选中的用户组？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf EditUsers)
                End If
            Else
                C1MessageBox.Show(RL.ErrMsg, MsgT3 + "E1107", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E1108", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub EditUsers(Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            CmdB.CommandText = "UPDATE SYS_USERS SET SEQ=@SEQ,USERSNAME=@USERSNAME,USERSREMARK=@USERSREMARK WHERE UGID=@UGID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@SEQ", T_UsersSeq.Text)
            CmdB.Parameters.AddWithValue("@USERSNAME", T_UsersName.Text)
            CmdB.Parameters.AddWithValue("@USERSREMARK", T_UsersRemark.Text)
            ' The WHERE key is the UGID captured at selection time, not the grid's current
            ' SelectedItem.
            CmdB.Parameters.AddWithValue("@UGID", CStr(If(T_UsersName.Tag, "")))
            Dim RL As DbCommandExecuteResult
            RL = CmdB.Execute
            If RL.ErrMsg = "" Then
                ' The log records the group's UGID from the tag, not the edited name.
                UserLog("修改用户组", T_UsersName.Tag)
                LoadUsers()
                C1MessageBox.Show("修改用户组完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(RL.ErrMsg, MsgT3 + "E1109", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub
    Private Sub B_Users_Del_Click(sender As Object, e As RoutedEventArgs) Handles B_Users_Del.Click
        If DataUsers.SelectedItem Is Nothing Then
            C1MessageBox.Show("选择需要删除的用户组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' This is the same three-part permission check as in the edit path. It uses the creator id
        ' stored by the selection handler.
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" And T_UsersSeq.Tag <> UUID And B_Users_Refresh.Tag IsNot Nothing Then
            C1MessageBox.Show("没有权限删除选择的用户组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ' Deletion itself happens in UsersDeleteReturnResult once the question is answered.
            C1MessageBox.Show("是否真的要删除选中的用户组？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, AddressOf UsersDeleteReturnResult)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E1111", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub B_Users_Purview_Click(sender As Object, e As RoutedEventArgs) Handles B_Users_Purview.Click
        If DataUsers.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择设置权限的用户组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The permission dialog is a modal C1Window that hosts a ChildPurview for the selected
        ' group's UGID, with TYPE set to 1.
        Dim c1w As New C1.WPF.C1Window
        Dim Child As New ChildPurview
        c1w.Style = Application.Current.Resources("C1WindowStyle")
        Child.UGID = DataUsers.SelectedItem("UGID").ToString
        Child.TYPE = 1
        ' The child receives a reference to its hosting window.
        Child.W = c1w
        c1w.Content = Child
        c1w.ShowMaximizeButton = False
        c1w.ShowMinimizeButton = False
        c1w.IsResizable = False
        c1w.Header = "用户组权限设置"
        c1w.CenterOnScreen()
        ' The handler is attached before ShowModal so that it is in place when the window closes.
        ' The list reloads only if the closed window's Tag has been set.
        AddHandler c1w.Closed, Sub(s1, e1)
                                   If s1.Tag IsNot Nothing Then
                                       LoadUser()
                                   End If
                               End Sub
        c1w.ShowModal()
    End Sub
    Private Sub B_Users_User_Click(sender As Object, e As RoutedEventArgs) Handles B_Users_User.Click
        If DataUsers.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择关联用户的用户组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The dialog is built the same way as the permission one, but it has no Closed handler, so
        ' nothing is reloaded after it closes.
        Dim c1w As New C1.WPF.C1Window
        Dim Child As New ChildUsers
        c1w.Style = Application.Current.Resources("C1WindowStyle")
        Child.W = c1w
        Child.UGID = DataUsers.SelectedItem("UGID").ToString
        c1w.Content = Child
        c1w.ShowMaximizeButton = False
        c1w.ShowMinimizeButton = False
        c1w.IsResizable = False
        c1w.Header = "用户组关联用户"
        c1w.CenterOnScreen()
        c1w.ShowModal()
    End Sub


    Private Sub B_User_Add_Click(sender As Object, e As RoutedEventArgs) Handles B_User_Add.Click
        ' This button only shows a warning and returns, so no user record is written from this
        ' handler.
        C1MessageBox.Show("当前版本为单机使用，不具备添加用户及分配权限能力，如有需要可更换其他版本，关于中有下载网址。", "提示", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)

    End Sub
    ''' <summary>
    ''' This is a dialog callback that inserts one SYS_USER row when the answer is Yes. The column
    ''' set depends on VerID.
    ''' </summary>
    Private Sub AddUser(Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            ' VerID 3 writes a MODULEWIDTH column, while VerID 1 or 4 writes TREEWIDTH instead.
            ' For any other VerID, no CommandText is set here.
            If VerID = 3 Then
                ' SEQ is computed inside the INSERT as the table's MAX(SEQ)+1, or 1 when the table
                ' is empty. For example, a highest SEQ of 7 gives the new row 8. USERSOUND is
                ' always the literal '0'.
                CmdB.CommandText = "INSERT INTO SYS_USER(UUID,DID,USERNAME,LOGINNAME,USERPASS,USERMOBILE,USEREMAIL,ISENABLE,ISMANAGE,ISDESIGN,ISBULLETIN,USERREMARK,ISGROUP,ISANIMATION,CUSTOMTEXT1,CUSTOMTEXT2,CUSTOMTEXT3,CUSTOMTEXT4,CUSTOMTEXT5,CUSTOMINT1,CUSTOMINT2,CUSTOMDATE1,CUSTOMDATE2,MODULEWIDTH,ISRL,USERLOCK,USERSOUND,ADDUID,ISAPP,ISSYNC,SEQ) VALUES(@UUID,@DID,@USERNAME,@LOGINNAME,@USERPASS,@USERMOBILE,@USEREMAIL,@ISENABLE,@ISMANAGE,@ISDESIGN,@ISBULLETIN,@USERREMARK,@ISGROUP,@ISANIMATION,@CUSTOMTEXT1,@CUSTOMTEXT2,@CUSTOMTEXT3,@CUSTOMTEXT4,@CUSTOMTEXT5,@CUSTOMINT1,@CUSTOMINT2,@CUSTOMDATE1,@CUSTOMDATE2,@MODULEWIDTH,@ISRL,@USERLOCK,'0',@ADDUID,@ISAPP,@ISSYNC,(SELECT CASE WHEN MAX(SEQ) IS NULL THEN 1 ELSE MAX(SEQ) +1 END FROM SYS_USER))"
            ElseIf VerID = 1 Or VerID = 4 Then
                CmdB.CommandText = "INSERT INTO SYS_USER(UUID,DID,USERNAME,LOGINNAME,USERPASS,USERMOBILE,USEREMAIL,ISENABLE,ISMANAGE,ISDESIGN,ISBULLETIN,USERREMARK,ISGROUP,ISANIMATION,CUSTOMTEXT1,CUSTOMTEXT2,CUSTOMTEXT3,CUSTOMTEXT4,CUSTOMTEXT5,CUSTOMINT1,CUSTOMINT2,CUSTOMDATE1,CUSTOMDATE2,TREEWIDTH,ISRL,USERLOCK,USERSOUND,ADDUID,ISAPP,ISSYNC,SEQ) VALUES(@UUID,@DID,@USERNAME,@LOGINNAME,@USERPASS,@USERMOBILE,@USEREMAIL,@ISENABLE,@ISMANAGE,@ISDESIGN,@ISBULLETIN,@USERREMARK,@ISGROUP,@ISANIMATION,@CUSTOMTEXT1,@CUSTOMTEXT2,@CUSTOMTEXT3,@CUSTOMTEXT4,@CUSTOMTEXT5,@CUSTOMINT1,@CUSTOMINT2,@CUSTOMDATE1,@CUSTOMDATE2,@TREEWIDTH,@ISRL,@USERLOCK,'0',@ADDUID,@ISAPP,@ISSYNC,(SELECT CASE WHEN MAX(SEQ) IS NULL THEN 1 ELSE MAX(SEQ) +1 END FROM SYS_USER))"
            End If
            ' The new UUID is kept in a local variable because UsersLink needs it again after the
            ' insert.
            Dim uuid1 As String = Guid.NewGuid.ToString
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@UUID", uuid1)
            CmdB.Parameters.AddWithValue("@ADDUID", UUID)
            ' The department id comes from the Tag of the selected tree node, so a tree selection
            ' is required.
            CmdB.Parameters.AddWithValue("@DID", TreeUser.SelectedItem.Tag)
            CmdB.Parameters.AddWithValue("@USERNAME", T_UserName.Text)
            CmdB.Parameters.AddWithValue("@LOGINNAME", T_LoginName.Text)
            ' The stored value is Encrypt applied to the login name joined with the password. For
            ' example, login "amy" and password "pw" encrypt "amypw".
            CmdB.Parameters.AddWithValue("@USERPASS", Encrypt(T_LoginName.Text + T_Password.Password, ""))
            CmdB.Parameters.AddWithValue("@USERMOBILE", T_Mobile.Text)
            CmdB.Parameters.AddWithValue("@USEREMAIL", T_EMail.Text)
            CmdB.Parameters.AddWithValue("@ISENABLE", IsEnable.IsChecked)
            ' The manage, design, bulletin and animation flags are fixed to False for new users,
            ' and ISGROUP to True.
            CmdB.Parameters.AddWithValue("@ISMANAGE", False)
            CmdB.Parameters.AddWithValue("@ISDESIGN", False)
            CmdB.Parameters.AddWithValue("@ISBULLETIN", False)
            CmdB.Parameters.AddWithValue("@ISGROUP", True)
            CmdB.Parameters.AddWithValue("@ISANIMATION", False)
            CmdB.Parameters.AddWithValue("@USERREMARK", "")
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT1", T_CustomText1.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT2", T_CustomText2.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT3", T_CustomText3.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT4", T_CustomText4.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMTEXT5", T_CustomText5.Text)
            CmdB.Parameters.AddWithValue("@CUSTOMINT1", T_CustomInt1.Value)
            CmdB.Parameters.AddWithValue("@CUSTOMINT2", T_CustomInt2.Value)
            ' Only the first date box is tested. When it is empty, both dates are stored as
            ' 1900-1-1, even if the second box has a value.
            If T_CustomDate1.DateTime Is Nothing Then
                CmdB.Parameters.AddWithValue("@CUSTOMDATE1", CDate("1900-1-1"))
                CmdB.Parameters.AddWithValue("@CUSTOMDATE2", CDate("1900-1-1"))
            Else
                CmdB.Parameters.AddWithValue("@CUSTOMDATE1", T_CustomDate1.DateTime)
                CmdB.Parameters.AddWithValue("@CUSTOMDATE2", T_CustomDate2.DateTime)
            End If
            ' This parameter must match the column that the VerID branch above put into the
            ' command.
            If VerID = 1 Or VerID = 4 Then
                CmdB.Parameters.AddWithValue("@TREEWIDTH", 0)
            Else
                CmdB.Parameters.AddWithValue("@MODULEWIDTH", "")
            End If
            CmdB.Parameters.AddWithValue("@ISRL", IsRL.IsChecked)
            CmdB.Parameters.AddWithValue("@USERLOCK", IsLock.IsChecked)
            CmdB.Parameters.AddWithValue("@ISAPP", IsAPP.IsChecked)
            CmdB.Parameters.AddWithValue("@ISSYNC", IsSync.IsChecked)
            Dim RL As DbCommandExecuteResult
            RL = CmdB.Execute
            If RL.ErrMsg = "" Then
                ' UsersLink receives the new user's UUID only after a successful insert, followed
                ' by the log entry, a field reset and the LoadUser refresh.
                UsersLink(uuid1)
                UserLog("添加用户", T_UserName.Text)
                T_UserName.Text = ""
                T_LoginName.Text = ""
                T_Password.Password = ""
                T_Mobile.Text = ""
                T_EMail.Text = ""
                LoadUser()
                C1MessageBox.Show("添加用户完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(RL.ErrMsg, MsgT3 + "E1064", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

End Class
