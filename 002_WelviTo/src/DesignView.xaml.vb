Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF
Imports C1.WPF.Toolbar
Imports C1.WPF.Extended
Imports Newtonsoft.Json.Linq
Imports C1.WPF.BarCode
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls
Imports WelviTo.BLL
Imports WelviTo.Utility

Partial Public Class DesignView
    Inherits Page

End Class
