' Loads every template row from SYS_VIEW_TEMPLATE once into the shared DataTable T, binds those
' rows to GridTemp, and lets the user narrow the grid to rows whose GID column matches the public
' GID field. On save, it checks the template numbers across all of T, not just the visible rows.
' It then writes each row's enable flag and number back in one transaction. TEMPLATETYPE picks the
' table each row is written to. Both the filter and the save read T, so they depend on the load
' having succeeded.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media.Animation
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite

Partial Public Class ChildTemplate
    Inherits UserControl

    Public W As C1Window
    Public GID As String
    Dim T As DataTable

    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub ChildTemplate_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler makes the query run only on the first Loaded event, even if the
        ' control leaves and re-enters the visual tree.
        RemoveHandler Me.Loaded, AddressOf ChildTemplate_Loaded
        Try
            ClearCmdB()
            With CmdB
                .CommandText = "SELECT RID,ISENABLE,TEMPLATENUMBER,TEMPLATENAME,GROUPNUMBER,GROUPNAME,USERNAME,GID,TEMPLATETYPE FROM SYS_VIEW_TEMPLATE ORDER BY GROUPNUMBER,TEMPLATENUMBER"
                .CommandType = DbCommandType.Text
                .ExecuteType = DbExecuteType.Reader
            End With
            Dim ER As DbCommandExecuteResult = CmdB.Execute
            ' An empty ErrMsg means success. On failure T stays unset, so the filter checkbox and
            ' save button are disabled because their handlers read T.
            If ER.ErrMsg = "" Then
                T = ER.ReaderResult
                ER.ReaderResult = Nothing
                GC.Collect()
                GridTemp.ItemsSource = T.Rows.ToList
                GetTempCount()
            Else
                IsMe.IsEnabled = False
                SaveButton.IsEnabled = False
                C1MessageBox.Show(ER.ErrMsg, MsgT3 & "E4014", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E4014", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub
    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        ' The host must assign W before this button is clicked, since this control has no other
        ' reference to its window.
        W.Close()
    End Sub
    Private Sub IsMe_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles IsMe.Click
        If IsMe.IsChecked = True Then
            ' Filtering only changes what the grid shows. T keeps every row, and the save still
            ' processes all of them.
            GridTemp.ItemsSource = (From Row As DataRow In T.Rows Where Row.Item("GID") = GID).ToList
        Else
            GridTemp.ItemsSource = T.Rows.ToList
        End If

        GetTempCount()
    End Sub
    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SaveButton.Click
        ClearCmdB()
        With CmdB
            .CommandText = "A"
            .CommandType = DbCommandType.Text
            .ExecuteType = DbExecuteType.Transaction
        End With
        ' An empty template number anywhere in T stops the save before any update is queued.
        If (From Row As DataRow In T.Rows Where Row.Item("TEMPLATENUMBER") = "").Count > 0 Then
            C1MessageBox.Show("模板编号不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        For iA As Integer = 1 To T.Rows.Count
            Dim RID As String = T.Rows(iA - 1).Item("RID")
            Dim TEMPLATENUMBER As String = T.Rows(iA - 1).Item("TEMPLATENUMBER")
            ' Each row's number is compared with every row that has a different RID. For example,
            ' two rows both numbered "05" block the whole save.
            If (From Row As DataRow In T.Rows Where Row.Item("TEMPLATENUMBER") = TEMPLATENUMBER And Row.Item("RID") <> RID).Count > 0 Then
                C1MessageBox.Show("模板编号不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        Next

        For iA As Integer = 1 To T.Rows.Count
            Dim ci As New TransactionItem
            ' TEMPLATETYPE 1, 2 and 3 route the row to SYS_TEMPLATE, SYS_TEMPLATE_OLAP and
            ' SYS_TEMPLATE_CHART respectively.
            If T.Rows(iA - 1).Item("TEMPLATETYPE") = 1 Then
                ci.CommandText = "UPDATE SYS_TEMPLATE SET ISENABLE=@ISENABLE,TEMPLATENUMBER=@TEMPLATENUMBER WHERE RID=@RID"
            ElseIf T.Rows(iA - 1).Item("TEMPLATETYPE") = 2 Then
                ci.CommandText = "UPDATE SYS_TEMPLATE_OLAP SET ISENABLE=@ISENABLE,TEMPLATENUMBER=@TEMPLATENUMBER WHERE RID=@RID"
            ElseIf T.Rows(iA - 1).Item("TEMPLATETYPE") = 3 Then
                ci.CommandText = "UPDATE SYS_TEMPLATE_CHART SET ISENABLE=@ISENABLE,TEMPLATENUMBER=@TEMPLATENUMBER WHERE RID=@RID"
            End If
            ci.CommandType = DbCommandType.Text
            ci.Parameters.AddWithValue("@ISENABLE", T.Rows(iA - 1).Item("ISENABLE"))
            ci.Parameters.AddWithValue("@TEMPLATENUMBER", T.Rows(iA - 1).Item("TEMPLATENUMBER"))
            ci.Parameters.AddWithValue("@RID", T.Rows(iA - 1).Item("RID"))
            CmdB.Transaction.Add(ci)
        Next

        ' All queued updates run as a single transaction.
        Dim ER As DbCommandExecuteResult = CmdB.Execute()
        If ER.ErrMsg = "" Then
            C1MessageBox.Show("保存模板设置完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Else
            C1MessageBox.Show(ER.ErrMsg, MsgT3 & "E3055", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If

    End Sub
    Private Sub GetTempCount()
        ' Counts the grid's current rows, so it is called after every rebinding to keep the label
        ' in step with the filter.
        IsMe.Content = "仅显示本分类模板  " & "[共：" & GridTemp.Rows.Count.ToString & "个模板]"
    End Sub
End Class
