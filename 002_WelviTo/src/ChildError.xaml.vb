' Shows an error in window W as a title, a message and longer detail text that stays hidden until
' Details is pressed. The Exception constructor fills all three from the exception, while the
' parameterless one leaves them to the caller. When the control loads, the Details button is
' disabled if there is no detail text. Pressing it switches between a short and a tall layout and
' recentres W each time.
Imports System.Windows.Controls, C1.WPF


Partial Public Class ChildError
    Inherits System.Windows.Controls.UserControl
    Public W As C1.WPF.C1Window

    ''' <summary>
    ''' ChildErrorShow fills ErrorTtile, ErrorContents and SQLContents itself.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' An unhandled exception: its type, its message, and its full text behind Details.
    ''' </summary>
    Public Sub New(ByVal ex As Exception)
        Me.New()
        ErrorTtile.Text = ex.GetType.FullName
        ErrorContents.Text = ex.Message
        SQLContents.Text = ex.ToString
    End Sub
    Private Sub ChildError_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If SQLContents.Text = "" Then detail.IsEnabled = False
    End Sub

    Private Sub Close_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Close.Click
        W.Close()
    End Sub

    Private Sub detail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles detail.Click
        ' A height of 133 marks the collapsed layout; any other height is treated as expanded and
        ' collapses back to 133.
        If Me.Height = 133 Then
            label2.Visibility = Windows.Visibility.Visible
            SQLContents.Visibility = Windows.Visibility.Visible
            Me.Height = 278
        Else
            label2.Visibility = Windows.Visibility.Collapsed
            SQLContents.Visibility = Windows.Visibility.Collapsed
            Me.Height = 133
        End If
        W.CenterOnScreen()
    End Sub

    Private Sub find_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles find.Click
        ' Opens a fixed forum page through the shell's default handler for web addresses.
        System.Diagnostics.Process.Start("http://www.forum.example/forum.php?mod=viewthread&tid=1868&highlight=%B4%ED%CE%F3")
    End Sub
End Class
