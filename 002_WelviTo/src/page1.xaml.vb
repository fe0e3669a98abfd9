' Code-behind whose constructor only builds the page's XAML-declared content.
Partial Public Class Page1


    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

    End Sub
End Class
