Imports C1.WPF

Partial Public Class ChildField
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Must be set by the opener before either button is clicked; both buttons only close it.
    ''' </summary>
    Public w As C1Window
    Public Nodes(), NodeProperty() As String
    Public DP, ID, FDID As String
    Sub New()
        InitializeComponent()
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        w.Close()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        w.Close()
    End Sub


End Class
