' Lets an operator choose which users belong to one user group, identified by UGID, inside a host
' C1Window. On load it queries every user, adds an XZ flag of 'TRUE' or 'FALSE' for current
' membership, and binds the rows to the grid. The checkboxes edit XZ, Enter in the search box
' filters, and OK rewrites the group's links in one transaction. The caller must set UGID and W
' before the control loads, because the query and the window header use them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports C1.WPF
Imports System.Data.Wpf.Sqlite

Partial Public Class ChildUsers
    Inherits UserControl
    Public UGID As String
    Public W As C1Window
    Private Sub ChildUsers_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler runs the query only on the first Loaded event, not each time the
        ' control is re-added to the visual tree.
        RemoveHandler Me.Loaded, AddressOf ChildUsers_Loaded
        ClearCmdB()
        DataPurview.IsLoading = True
        DataPurview.ItemsSource = Nothing
        ' The NOT IN branch yields non-members with XZ 'FALSE' and the join branch yields members
        ' with 'TRUE', so each user falls in one branch and rows come back ordered by SEQ.
        SQL = "SELECT SEQ,'FALSE' XZ,UUID,USERNAME,DEPTNAME,CUSTOMTEXT1,CUSTOMTEXT2,CUSTOMTEXT3 FROM SYS_VIEW_USER WHERE UUID NOT IN (SELECT UUID FROM SYS_USERS_LINK WHERE UGID=@UGID)UNION SELECT SYS_VIEW_USER.SEQ,'TRUE' AS XZ,SYS_VIEW_USER.UUID,SYS_VIEW_USER.USERNAME,SYS_VIEW_USER.DEPTNAME,SYS_VIEW_USER.CUSTOMTEXT1,SYS_VIEW_USER.CUSTOMTEXT2,SYS_VIEW_USER.CUSTOMTEXT3 FROM SYS_USERS_LINK INNER JOIN SYS_VIEW_USER ON SYS_USERS_LINK.UUID = SYS_VIEW_USER.UUID WHERE SYS_USERS_LINK.UGID=@UGID ORDER BY SEQ"
        CmdB.CommandText = SQL
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        CmdB.Parameters.Clear()
        CmdB.Parameters.AddWithValue("@UGID", UGID)
        Dim ER = CmdB.Execute
        If ER.ErrMsg = "" Then
            DataPurview.ItemsSource = ER.ReaderResult.Rows.ToList
            ' The header counts all users returned, not just members; 40 rows gives "(40)".
            W.Header = "用户组关联用户(" & ER.ReaderResult.Rows.Count.ToString & ")"
        Else
            C1MessageBox.Show(ER.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
        DataPurview.IsLoading = False
    End Sub
    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        If DataPurview.ItemsSource Is Nothing Then Exit Sub
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        Dim ITEM As New TransactionItem
        ' The delete is queued first, so after the transaction the group holds exactly the rows
        ' checked now and existing links are not duplicated.
        ITEM.CommandText = "DELETE FROM SYS_USERS_LINK WHERE UGID=@UGID"
        ITEM.CommandType = DbCommandType.Text
        ITEM.Parameters.AddWithValue("@UGID", UGID)
        CmdB.Transaction.Add(ITEM)

        ' Only checked rows get an insert; if none are checked, the transaction just empties the
        ' group.
        Dim RS = (From Row As DataRow In DataPurview.ItemsSource Where Row("XZ") = True)
        For I = 1 To RS.Count
            ITEM = New TransactionItem
            ITEM.CommandText = "INSERT INTO SYS_USERS_LINK(UUID,UGID) VALUES(@UUID,@UGID)"
            ITEM.CommandType = DbCommandType.Text
            ITEM.Parameters.Clear()
            ITEM.Parameters.AddWithValue("@UUID", RS(I - 1)("UUID"))
            ITEM.Parameters.AddWithValue("@UGID", UGID)
            CmdB.Transaction.Add(ITEM)
        Next
        Dim ER = CmdB.Execute
        If ER.ErrMsg = "" Then
            C1MessageBox.Show("关联用户完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Else
            C1MessageBox.Show(ER.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub IsAll_Click(sender As Object, e As RoutedEventArgs) Handles IsAll.Click
        For I = 1 To DataPurview.Rows.Count
            ' Copies the header checkbox state into the XZ column of every grid row.
            DataPurview.Rows(I - 1).DataItem("XZ") = IsAll.IsChecked
        Next
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub

    Private Sub T_Find_KeyDown(sender As Object, e As KeyEventArgs) Handles T_Find.KeyDown
        If e.Key = Key.Enter Then
            aa.Filter = ""
            DataPurview.FiltersCombination = C1.WPF.DataGrid.DataGridFilterCombination.And
            aa.Filter = T_Find.Text
        End If
    End Sub
End Class
