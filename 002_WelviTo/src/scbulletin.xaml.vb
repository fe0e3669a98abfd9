' User control code-behind; construction just loads its XAML-declared layout.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports C1.WPF.Extended

Partial Public Class SCBulletin
    Inherits UserControl

    ''' <summary>
    ''' Named elements exist only after InitializeComponent.
    ''' </summary>
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

    End Sub

End Class
