Imports C1.WPF
Imports Newtonsoft.Json.Linq

''' <summary>
''' The list of the NEWS items (id, title). An item opens in ChildPublish T=4, whose OK button marks
''' it read in SYS_NEWS.
''' </summary>
Partial Public Class NewsW
    Inherits System.Windows.Controls.UserControl

    Private Sub NewsW_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        RemoveHandler Me.Loaded, AddressOf NewsW_Loaded
        For Each Item As JToken In NEWS
            Dim LI As New ListBoxItem
            LI.Content = CStr(Item("title"))
            LI.Tag = CStr(Item("id"))
            NewsList.Items.Add(LI)
        Next
    End Sub

    Private Sub B_View_Click(sender As Object, e As RoutedEventArgs) Handles B_View.Click
        ShowNews()
    End Sub

    Private Sub NewsList_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles NewsList.MouseDoubleClick
        ShowNews()
    End Sub

    Private Sub ShowNews()
        Dim LI As ListBoxItem = NewsList.SelectedItem
        If LI Is Nothing Then Exit Sub
        Dim T As New C1Window
        Dim P As New ChildPublish
        T.Style = Application.Current.Resources("C1WindowStyle")
        P.T = 4
        P.ID = LI.Tag
        P.W = T
        T.Width = 680
        T.Height = 520
        T.Content = P
        T.ShowMaximizeButton = False
        T.ShowMinimizeButton = False
        T.Header = LI.Content
        T.CenterOnScreen()
        T.ShowModal()
    End Sub
End Class
