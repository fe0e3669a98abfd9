' User control code-behind; the constructor's sole job is loading its XAML content.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports C1.WPF
Imports C1.WPF.C1Chart
Imports C1.WPF.DataGrid
Imports C1.WPF.Extended

Partial Public Class SCChartView
    Inherits UserControl

    ''' <summary>
    ''' Access named elements only after InitializeComponent.
    ''' </summary>
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

    End Sub
End Class
