' A WPF page whose constructor only builds its declared XAML content.
Imports Newtonsoft.Json
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports SpreadsheetGear
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Windows.Controls
Imports C1.WPF.Extended
Public Partial Class DesignOLAP
    Inherits System.Windows.Controls.Page

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
