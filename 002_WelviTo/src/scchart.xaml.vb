' User control code-behind whose construction just materializes its XAML layout.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports C1.WPF
Imports C1.WPF.C1Chart
Imports C1.WPF.DataGrid
Imports C1.WPF.Extended

Partial Public Class SCChart
    Inherits UserControl

    ''' <summary>
    ''' Markup elements are unusable before InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

    End Sub
End Class
