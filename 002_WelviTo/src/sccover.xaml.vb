' User control code-behind that builds its XAML-declared element tree on construction.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports C1.WPF.Extended

Partial Public Class SCCover
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent must precede any named-element access.
    ''' </summary>
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

    End Sub

End Class
