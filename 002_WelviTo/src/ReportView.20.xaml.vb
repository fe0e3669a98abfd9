Imports System.Data.Wpf.Sqlite
Imports System.Data.SqlClient
Imports C1.WPF.Extended
Imports C1.C1Excel
Imports C1.WPF.C1Chart
Imports C1.WPF.FlexChart
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports C1.WPF.DataGrid
Imports System.Windows.Markup

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

End Class
