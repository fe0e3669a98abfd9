Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports C1.WPF.OLAP
Imports C1.WPF.BarChart
Imports C1.WPF.TreeMap
Imports C1.WPF.Extended
Imports WelviTo.HQTreeGrid
Imports C1.WPF

Public Class SCOlapView  
	Inherits UserControl

    ''' <summary>
    ''' LayoutRoot exists only after InitializeComponent; its XAML declares no child elements.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
