' Handles the confirmation callbacks for the BasicSys page: each handler gets the button the user
' pressed as an integer and acts only when it equals MessageBoxResult.Yes. The image handlers
' clear a text box and its Tag, and the department handler hands off to EditDpet. The two delete
' handlers rebuild the shared CmdB as one transaction of DELETE statements keyed on the selected
' grid row's ID. On success they log, reload the grid and confirm; otherwise they show the error
' with a fixed code.
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports C1.WPF.TileView
Imports System.Data.Wpf.Sqlite
Imports Newtonsoft.Json.Linq

Partial Public Class BasicSys
    Inherits System.Windows.Controls.Page

    Private Sub TitleImgReturnResult(Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ' Tag is cleared along with the visible text, so the field no longer holds a chosen
            ' image.
            T_TitleImg.Tag = Nothing
            T_TitleImg.Text = ""
        End If
    End Sub

    Private Sub TopImgReturnResult(Type As Integer)
        If Type = MessageBoxResult.Yes Then
            T_TopImg.Tag = Nothing
            T_TopImg.Text = ""
        End If
    End Sub

    Private Sub DeptEditReturnResult(Type As Integer)
        If Type = MessageBoxResult.Yes Then
            EditDpet()
        End If
    End Sub

#Region "DataUsers操作"
    Private Sub UsersDeleteReturnResult(Type As Integer)

        If Type = MessageBoxResult.Yes Then
            ' A row must be selected in DataUsers, because its UGID column is read through a
            ' late-bound indexer.
            Dim UUID As String = CType(DataUsers.SelectedItem, Object)("UGID").ToString
            ' Doubling single quotes keeps an ID such as O'Neil inside the SQL string literal
            ' built below.
            Dim SqlID As String = UUID.Replace("'", "''")
            ' CmdB is shared, so it is cleared before this delete's statements are added.
            ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.ExecuteType = DbExecuteType.Transaction
            Dim Trans1 As New TransactionItem
            ' This must run before Trans2: its subquery finds RIDs from every purview row with
            ' this UUID, including the TYPE 1 rows that Trans2 removes.
            Trans1.CommandText = "DELETE FROM SYS_PURVIEW WHERE RID IN (SELECT RID FROM SYS_PURVIEW WHERE UUID='" & SqlID & "') AND TYPE = 0"
            Trans1.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(Trans1)

            Dim Trans2 As New TransactionItem
            Trans2.CommandText = "DELETE FROM SYS_PURVIEW WHERE UUID='" & SqlID & "' AND TYPE = 1"
            Trans2.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(Trans2)

            Dim Trans777 As New TransactionItem
            ' Link and purview rows go before the SYS_USERS row itself, so no row is left pointing
            ' at the deleted group.
            Trans777.CommandText = "DELETE FROM SYS_USERS_LINK WHERE UGID='" & SqlID & "'"
            Trans777.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(Trans777)

            Dim Trans789 As New TransactionItem
            Trans789.CommandText = "DELETE FROM SYS_USERS WHERE UGID='" & SqlID & "'"
            Trans789.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(Trans789)

            Dim ResultB As DbCommandExecuteResult = CmdB.Execute()
            ' An empty ErrMsg is treated as success; any other text is shown as the error.
            If ResultB.ErrMsg = "" Then
                UserLog("删除用户组", UUID)
                LoadUsers()
                C1MessageBox.Show("删除用户组完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(ResultB.ErrMsg, MsgT3 & "E1110", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub
#End Region

#Region "配置MsgBox返回信息"
    Private Sub AddUserReturnResult(a0 As System.Windows.MessageBoxResult)
        ' The enum is converted with CInt, so AddUser gets the same integer form the other
        ' handlers compare against.
        AddUser(CInt(a0))
    End Sub

    Private Sub UserDeleteReturnResult(Type As Integer)
        If Type = MessageBoxResult.Yes Then
            Dim UUID As String = CType(DataUser.SelectedItem, Object)("UUID").ToString
            Dim SqlID As String = UUID.Replace("'", "''")
            ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.ExecuteType = DbExecuteType.Transaction
            Dim Trans As New TransactionItem
            ' Unlike the group delete, this removes every purview row for the user, whatever its
            ' TYPE.
            Trans.CommandText = "DELETE FROM SYS_PURVIEW WHERE UUID='" & SqlID & "'"
            Trans.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(Trans)

            Dim Trans2 As New TransactionItem
            Trans2.CommandText = "DELETE FROM SYS_USER WHERE UUID='" & SqlID & "'"
            Trans2.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(Trans2)

            Dim Trans3 As New TransactionItem
            Trans3.CommandText = "DELETE FROM SYS_USERS_LINK WHERE UUID='" & SqlID & "'"
            Trans3.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(Trans3)

            Dim Trans4 As New TransactionItem
            Trans4.CommandText = "DELETE FROM SYS_ADVPER WHERE UUID='" & SqlID & "'"
            Trans4.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(Trans4)

            Dim ResultB As DbCommandExecuteResult = CmdB.Execute()
            If ResultB.ErrMsg = "" Then
                UserLog("删除用户", UUID)
                LoadUser()
                C1MessageBox.Show("删除用户完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(ResultB.ErrMsg, MsgT3 & "E1068", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

#End Region
End Class
