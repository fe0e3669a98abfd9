' Lets the user pick which enabled users may edit and which may view one field of a record, and
' saves those picks. The caller sets W, RID and GD before the control loads. On load, the selected
' grid row supplies the field, two separate user tables fill the edit and view grids, and existing
' SYS_FIELD_EV rows pre-check the matching users. OK rebuilds the field's entries in one batched
' execution and closes the window, while Cancel closes without saving. The 选择 column in each user
' table holds the check state that the grids, the select-all boxes and the save loop all share.
Imports SpreadsheetGear
Imports C1.C1Excel
Imports System.Data.Wpf.Sqlite
Imports Microsoft.Win32
Imports Norritia.Flow
Imports C1.WPF.Localization
Imports C1.WPF
Partial Public Class ChildEV
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Host window, closed after a successful save or on cancel.
    ''' </summary>
    Public W As C1.WPF.C1Window
    Public RID As String
    ''' <summary>
    ''' Grid whose selected row gives FID and FIELDNAME; it must have a selection before this
    ''' control loads.
    ''' </summary>
    Public GD As C1.WPF.DataGrid.C1DataGrid
    Dim FID As String
    Dim FieldName As String
    ''' <summary>
    ''' U1 backs the edit grid and U2 the view grid; they hold separate copies of the same user list
    ''' so their checks stay independent.
    ''' </summary>
    Dim U1 As DataTable
    Dim U2 As DataTable
    ''' <summary>
    ''' Existing SYS_FIELD_EV rows for this RID and FID, read once on load to set the initial
    ''' checks.
    ''' </summary>
    Dim EV As DataTable
    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        ' Both tables are set only when loading succeeded, so after a failed load OK does nothing
        ' and the window stays open.
        If U1 Is Nothing OrElse U2 Is Nothing Then Exit Sub
        ClearCmdB()
        CmdB.CommandText = "A" : CmdB.ExecuteType = DbExecuteType.Transaction
        Dim TR As New TransactionItem
        ' Deleting all entries for the record and field first means the inserts below replace the
        ' saved picks rather than add to them; a user unchecked in both grids ends with no row.
        TR.CommandText = "DELETE FROM SYS_FIELD_EV WHERE RID=@RID AND FID=@FID"
        TR.CommandType = DbCommandType.Text : TR.Parameters.Clear()
        TR.Parameters.AddWithValue("@RID", RID)
        TR.Parameters.AddWithValue("@FID", FID) : CmdB.Transaction.Add(TR)
        ' Each checked row in the edit grid becomes one EDIT row; a user checked in both grids
        ' gets both an EDIT and a VIEW row.
        For i As Integer = 1 To U1.Rows.Count
            If U1.Rows(i - 1)("选择") = True Then
                TR = New TransactionItem
                TR.CommandText = "INSERT INTO SYS_FIELD_EV(RID,UUID,TYPE,FID,FIELDNAME) VALUES(@RID,@UUID,@TYPE,@FID,@FIELDNAME)"
                TR.CommandType = DbCommandType.Text : TR.Parameters.Clear()
                TR.Parameters.AddWithValue("@RID", RID)
                TR.Parameters.AddWithValue("@UUID", U1.Rows(i - 1)("UUID"))
                TR.Parameters.AddWithValue("@TYPE", "EDIT")
                TR.Parameters.AddWithValue("@FID", FID)
                TR.Parameters.AddWithValue("@FIELDNAME", FieldName) : CmdB.Transaction.Add(TR)
            End If
        Next
        For i As Integer = 1 To U2.Rows.Count
            If U2.Rows(i - 1)("选择") = True Then
                TR = New TransactionItem
                TR.CommandText = "INSERT INTO SYS_FIELD_EV(RID,UUID,TYPE,FID,FIELDNAME) VALUES(@RID,@UUID,@TYPE,@FID,@FIELDNAME)"
                TR.CommandType = DbCommandType.Text : TR.Parameters.Clear()
                TR.Parameters.AddWithValue("@RID", RID)
                TR.Parameters.AddWithValue("@UUID", U2.Rows(i - 1)("UUID"))
                TR.Parameters.AddWithValue("@TYPE", "VIEW")
                TR.Parameters.AddWithValue("@FID", FID)
                TR.Parameters.AddWithValue("@FIELDNAME", FieldName) : CmdB.Transaction.Add(TR)
            End If
        Next
        ' The delete and all inserts are queued on CmdB.Transaction and run here in the order they
        ' were added.
        Dim CER As DbCommandExecuteResult = CmdB.Execute
        ' On error the message is shown and the window stays open, so the user can retry or
        ' cancel.
        If CER.ErrMsg <> "" Then
            C1.WPF.C1MessageBox.Show(CER.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error) : Exit Sub
        End If
        W.Close()
    End Sub
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Cancel.Click
        W.Close()
    End Sub
    Private Sub ChildEV_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Key values are read before the queries because the third query filters on FID.
        FID = GD.SelectedItem.Item("FID")
        FieldName = GD.SelectedItem.Item("FIELDNAME")
        Try
            ClearCmdB()
            CmdB.CommandText = "SELECT '0' AS 选择,UUID,USERNAME,DEPTNAME FROM SYS_VIEW_USER WHERE ISENABLE='1' ORDER BY SEQ"
            CmdB.ExecuteType = DbExecuteType.Reader : CmdB.CommandType = DbCommandType.Text
            Dim CER As DbCommandExecuteResult = CmdB.Execute
            If CER.ErrMsg = "" Then
                U1 = CER.ReaderResult : CER.ReaderResult = Nothing : GridU1.ItemsSource = U1.Rows
                ClearCmdB()
                ' Runs the same user query again so U2 is a distinct table, not a second view of
                ' U1.
                CmdB.CommandText = "SELECT '0' AS 选择,UUID,USERNAME,DEPTNAME FROM SYS_VIEW_USER WHERE ISENABLE='1' ORDER BY SEQ"
                CmdB.ExecuteType = DbExecuteType.Reader : CmdB.CommandType = DbCommandType.Text
                Dim CER2 As DbCommandExecuteResult = CmdB.Execute
                If CER2.ErrMsg = "" Then
                    U2 = CER2.ReaderResult : CER2.ReaderResult = Nothing : Me.GridU2.ItemsSource = U2.Rows
                    ClearCmdB()
                    ' Binds the record and field so only this field's saved entries are read.
                    CmdB.CommandText = "SELECT * FROM SYS_FIELD_EV WHERE RID=@RID AND FID=@FID"
                    CmdB.Parameters.AddWithValue("@RID", RID)
                    CmdB.Parameters.AddWithValue("@FID", FID)
                    CmdB.ExecuteType = DbExecuteType.Reader : CmdB.CommandType = DbCommandType.Text
                    Dim CER3 As DbCommandExecuteResult = CmdB.Execute
                    If CER3.ErrMsg = "" Then
                        EV = CER3.ReaderResult : CER3.ReaderResult = Nothing
                        ' For each saved row, its TYPE picks the table and its UUID finds the row
                        ' to check; for example, a row with TYPE EDIT and UUID X checks the U1 row
                        ' whose UUID is X. Rows of any other TYPE are ignored.
                        For i As Integer = 1 To EV.Rows.Count
                            If EV.Rows(i - 1)("TYPE") = "EDIT" Then
                                For j As Integer = 1 To U1.Rows.Count
                                    If U1.Rows(j - 1)("UUID") = EV.Rows(i - 1)("UUID") Then
                                        U1.Rows(j - 1)("选择") = True
                                    End If
                                Next
                            End If
                            If EV.Rows(i - 1)("TYPE") = "VIEW" Then
                                For j As Integer = 1 To U2.Rows.Count
                                    If U2.Rows(j - 1)("UUID") = EV.Rows(i - 1)("UUID") Then
                                        U2.Rows(j - 1)("选择") = True
                                    End If
                                Next
                            End If
                        Next
                    Else
                        C1.WPF.C1MessageBox.Show(CER3.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                    End If
                Else
                    C1.WPF.C1MessageBox.Show(CER2.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                End If
            Else
                C1.WPF.C1MessageBox.Show(CER.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
        ' Runs after the load whether it succeeded, failed or threw.
        GC.Collect()
    End Sub
    Private Sub IsAllU1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles IsAllU1.Click
        ' Sets every row's 选择 to the select-all box's current state, which the save loop then
        ' reads.
        For i As Integer = 1 To U1.Rows.Count
            U1.Rows(i - 1)("选择") = IsAllU1.IsChecked
        Next
    End Sub
    Private Sub IsAllU2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles IsAllU2.Click
        ' Same as the edit grid's select-all, applied to the view table U2.
        For i As Integer = 1 To U2.Rows.Count
            U2.Rows(i - 1)("选择") = IsAllU2.IsChecked
        Next
    End Sub
End Class
