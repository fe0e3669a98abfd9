Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports C1.WPF.DataGrid
Imports C1.WPF.TileView
Imports C1.WPF.Extended
Imports C1.WPF
Imports SpreadsheetGear
Imports System.Windows.Threading
Imports SpreadsheetGear.Windows.Controls
Imports System.ComponentModel
Imports System.Timers
Imports System.Net.Mail
Partial Public Class SCExcel
    Inherits UserControl

    ''' <summary>
    ''' SCTitle, GridQY and backgroundGrid stay Nothing until InitializeComponent loads the XAML;
    ''' use them only afterwards.
    ''' </summary>
    Public Sub New() 

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
