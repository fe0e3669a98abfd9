' Hosts dialog buttons that close window W, setting its Tag True only on OK.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ChildPaste
    Inherits UserControl
    ''' <summary>
    ''' Must be set before either button is clicked.
    ''' </summary>
    Public W As C1.WPF.C1Window
    Public Sub New()
        ' 该调用是设计器需要的。
        InitializeComponent()

    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        W.Tag = True
        W.Close()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub
End Class
