Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports SpreadsheetGear
Imports System.data

''' <summary>
''' Declared later in the same cell, backgroundGrid draws over GridTask.
''' </summary>
Public Class SCTask 
	Inherits UserControl

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


End Class
