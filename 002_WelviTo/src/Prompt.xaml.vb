Imports C1.WPF

''' <summary>
''' W, Type, BT and NR are set before Loaded. Type 0 shows NR read-only for copying and OK closes;
''' Type 1 asks the user to type the code given in BT into T_NR, and the caller hooks OKButton
''' (and closes W once the code matches).
''' </summary>
Partial Public Class Prompt
    Inherits System.Windows.Controls.UserControl
    Public W As C1Window
    Public Type As Integer
    '标题
    Public BT As String
    '内容
    Public NR As String

    Private Sub Prompt_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        RemoveHandler Me.Loaded, AddressOf Prompt_Loaded
        T_BT.Text = BT
        T_NR.Text = NR
        If Type = 0 Then
            T_NR.IsReadOnly = True
            Cancel.Visibility = Visibility.Collapsed
            T_NR.SelectAll()
        End If
        T_NR.Focus()
    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        If Type = 0 Then W.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        W.Close()
    End Sub
End Class
