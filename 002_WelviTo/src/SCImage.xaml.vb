Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media.Animation
Imports C1.WPF.TileView
Partial Public Class SCImage
    Inherits UserControl

    ''' <summary>
    ''' SC_Image stays Nothing until InitializeComponent runs; set its Source only afterwards.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
