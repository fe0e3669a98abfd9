Imports Newtonsoft.Json.Linq
Imports Norritia.Flow
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Xaml
Imports System.Windows.Markup
Imports System.Threading.Thread
Imports C1.WPF
Imports C1.WPF.Pdf
Imports C1.C1Zip
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Windows.Ink
Imports System.Data.SqlTypes
Imports Newtonsoft.Json
Imports C1.Excel

Partial Public Class DesignFormula
    Inherits UserControl

End Class
