' Declares the code-behind for a user control whose only step is building its XAML-defined
' content.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media.Animation
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite

Partial Public Class ChildTaskField
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
