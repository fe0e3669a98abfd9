' Declares the state of a WPF user control: a SpreadsheetGear workbook, a C1 window, data tables,
' a tree view and a saved grid length.
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports C1.WPF

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' These five public fields, through FID, can be set directly by any code holding the control.
    ''' </summary>
    Public EW As SpreadsheetGear.IWorkbook
    Public W As C1.WPF.C1Window
    Public TQ As DataTable
    Public HX As DataTable
    Public FID As String
    Private F As DataTable
    Private FT As DataTable
    Private GIX1 As Integer
    Private GIX2 As Integer
    Private X As Boolean, WW As String, CTV As C1.WPF.C1TreeView
    Private SPW As GridLength

End Class
