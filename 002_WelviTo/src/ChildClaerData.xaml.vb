' Runs a confirmation-guarded data wipe for the records identified by RID. On load, the dialog
' reads the SYS_TABLE rows for that RID into C_TableName, with the alias as text and the table
' name in Tag. R1 and R2 switch between clearing every listed table and clearing only the chosen
' one, disabling or enabling the combo. OKButton_Click opens a modal prompt that shows a random
' number. Only when the user types that number back does it build one transaction of DELETE
' statements on CmdB, run it, log the action and report the result.
Imports System.Windows
Imports C1.WPF
Imports System.Data.Wpf.Sqlite

Partial Public Class ChildClaerData

    ''' <summary>
    ''' Host window supplied by the caller. Cancel closes it, while a successful clear closes only
    ''' the prompt window and leaves this one open.
    ''' </summary>
    Public W As C1Window
    ''' <summary>
    ''' Key into SYS_TABLE and SYS_FLOWDETAIL. It must be set before Loaded fires, because the load
    ''' query reads it, and single quotes are doubled wherever it goes into SQL.
    ''' </summary>
    Public RID As String

    Private Sub ChildClaerData_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire again when the control is re-added to the visual tree, so detaching
        ' first keeps the combo from being filled twice.
        RemoveHandler Me.Loaded, AddressOf ChildClaerData_Loaded
        ClearCmdB()
        CmdB.CommandText = "SELECT TABLENAME,TABLEALIAS,TABLETYPE FROM SYS_TABLE WHERE RID='" & Replace(RID, "'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim RSB As DbCommandExecuteResult = CmdB.Execute
        If RSB.ErrMsg = "" Then
            ' Rows are walked with a one-based counter and read at J - 1. A result with no rows
            ' leaves the combo empty.
            For J As Integer = 1 To RSB.ReaderResult.Rows.Count
                Dim TableItem As New C1ComboBoxItem
                TableItem.Content = RSB.ReaderResult.Rows(J - 1)("TABLEALIAS")
                TableItem.Tag = RSB.ReaderResult.Rows(J - 1)("TABLENAME")
                ' TABLETYPE 1 entries are hidden from the list but still added, so the clear-all
                ' branch later deletes from them too.
                If RSB.ReaderResult.Rows(J - 1)("TABLETYPE") = 1 Then
                    TableItem.Visibility = Windows.Visibility.Collapsed
                End If
                C_TableName.Items.Add(TableItem)
            Next
            RSB.ReaderResult = Nothing
            RSB = Nothing
            GC.Collect()
        Else
            ' On a query error, nothing is added to the combo and the error text is shown with
            ' code E3041.
            C1MessageBox.Show(RSB.ErrMsg, MsgT3 & "E3041")
        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        W.Close()
    End Sub

    Private Sub R1_Click(sender As Object, e As RoutedEventArgs) Handles R1.Click
        If R1.IsChecked = True Then
            C_TableName.IsEnabled = False
        End If
    End Sub

    Private Sub R2_Click(sender As Object, e As RoutedEventArgs) Handles R2.Click
        If R2.IsChecked = True Then
            C_TableName.IsEnabled = True
        End If
    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        ' Single-table mode needs a selection, while clear-all mode ignores the combo.
        If R2.IsChecked And C_TableName.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Claer006"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim rd As New Random
        ' Random.Next returns a non-negative Integer that is turned into text. For example, 482913
        ' becomes "482913", which is shown at the end of the prompt text and must be typed back
        ' exactly.
        Dim SecureNumber As String = rd.Next
        Dim C_Claer007 As String = Application.Current.Resources("C_Claer007")
        Dim C_Report106 As String = Application.Current.Resources("C_Report106")
        Dim P_Window1 As New C1Window
        Dim PromptContent As New Prompt
        P_Window1.Style = Application.Current.Resources("C1WindowStyle")
        P_Window1.Header = MsgT1
        PromptContent.W = P_Window1
        PromptContent.Type = 1
        PromptContent.BT = C_Claer007 & Environment.NewLine & C_Report106 & SecureNumber
        PromptContent.NR = ""
        P_Window1.Content = PromptContent
        P_Window1.ShowMaximizeButton = False
        P_Window1.ShowMinimizeButton = False
        P_Window1.IsResizable = False
        P_Window1.CenterOnScreen()

        ' The handler closes over SecureNumber and P_Window1, so each prompt checks against its
        ' own number. An empty or mismatched entry only shows a warning and leaves the prompt open
        ' for another try.
        AddHandler PromptContent.OKButton.Click, Sub(s1 As Object, e1 As RoutedEventArgs)
                                                     If PromptContent.T_NR.Text <> "" AndAlso SecureNumber = PromptContent.T_NR.Text Then
                                                         ClearCmdB()
                                                         LoadPB.IsIndeterminate = True
                                                         CmdB.CommandText = "A"
                                                         CmdB.CommandType = DbCommandType.Text
                                                         CmdB.ExecuteType = DbExecuteType.Transaction
                                                         Dim TranItem As TransactionItem
                                                         ' Clear-all adds one DELETE per combo item, hidden
                                                         ' ones included, then removes the flow details for
                                                         ' this RID, all in one transaction.
                                                         If R1.IsChecked = True Then
                                                             For I As Integer = 1 To C_TableName.Items.Count
                                                                 TranItem = New TransactionItem
                                                                 TranItem.CommandText = "DELETE FROM " + C_TableName.Items(I - 1).Tag
                                                                 TranItem.CommandType = DbCommandType.Text
                                                                 CmdB.Transaction.Add(TranItem)
                                                             Next
                                                             TranItem = New TransactionItem
                                                             TranItem.CommandText = "DELETE FROM SYS_FLOWDETAIL WHERE RID='" & Replace(RID, "'", "''") & "'"
                                                             TranItem.CommandType = DbCommandType.Text
                                                             CmdB.Transaction.Add(TranItem)
                                                         Else
                                                             ' Single-table mode empties the chosen table, then
                                                             ' removes flow details of every SYS_TABLE entry with
                                                             ' that table name and TABLETYPE 1, not just those
                                                             ' for this RID.
                                                             TranItem = New TransactionItem
                                                             TranItem.CommandText = "DELETE FROM " + C_TableName.SelectedItem.Tag
                                                             TranItem.CommandType = DbCommandType.Text
                                                             CmdB.Transaction.Add(TranItem)
                                                             TranItem = New TransactionItem
                                                             TranItem.CommandText = "DELETE FROM SYS_FLOWDETAIL WHERE RID IN (SELECT RID FROM SYS_TABLE WHERE TABLENAME='" + Replace(C_TableName.SelectedItem.Tag, "'", "''") + "' AND TABLETYPE=1)"
                                                             TranItem.CommandType = DbCommandType.Text
                                                             CmdB.Transaction.Add(TranItem)
                                                         End If
                                                         ' LoadPB stays indeterminate only while this call
                                                         ' runs, and both outcomes reset it.
                                                         Dim RS As DbCommandExecuteResult = CmdB.Execute
                                                         If RS.ErrMsg = "" Then
                                                             LoadPB.IsIndeterminate = False
                                                             RS.ReaderResult = Nothing
                                                             RS = Nothing
                                                             GC.Collect()
                                                             ' Logging and the success message happen only after
                                                             ' the transaction reports no error.
                                                             UserLog(Application.Current.Resources("C_Claer008"), RID)
                                                             C1MessageBox.Show(Application.Current.Resources("C_Claer009"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                                                             P_Window1.Close()
                                                         Else
                                                             LoadPB.IsIndeterminate = False
                                                             C1MessageBox.Show(RS.ErrMsg, MsgT3 & "E3042")
                                                         End If
                                                     Else
                                                         C1MessageBox.Show("最终确认码不正确！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                     End If
                                                 End Sub
        P_Window1.ShowModal()
    End Sub

End Class
