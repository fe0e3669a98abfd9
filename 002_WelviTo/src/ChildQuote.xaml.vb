' Shows the rows of a data table in a grid and, from a button inside a grid cell, opens a modal
' formula editor for that row. The caller must set W, Dt and EW before the control loads, and the
' workbook is handed on to the editor.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.DataGrid

Partial Public Class ChildQuote
    Public W As C1.WPF.C1Window
    Public Dt As System.Data.Wpf.Sqlite.DataTable
    Public EW As SpreadsheetGear.IWorkbook
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ChildQuote_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The handler detaches itself, so the grid is bound once even if the control loads again.
        RemoveHandler Me.Loaded, AddressOf ChildQuote_Loaded
        GridFormula.ItemsSource = Dt.Rows
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        W.Close()
    End Sub

    Private Sub GX(sender As Object, e As RoutedEventArgs)
        ' The button's parent must be a DataGridCellPresenter, or DirectCast throws instead of
        ' giving Nothing.
        Dim cell = DirectCast(DirectCast(sender, Button).Parent, DataGridCellPresenter)
        If cell IsNot Nothing Then
            ' Selecting the clicked row first makes SelectedItem supply that row's RID and FID.
            GridFormula.SelectedIndex = cell.Row.Index
            Dim dia = New C1.WPF.C1Window
            Dim s As New DesignFormula
            dia.Style = Application.Current.Resources("C1WindowStyle")
            s.Tag = GridFormula.SelectedItem.Item("RID")
            s.FID = GridFormula.SelectedItem.Item("FID")
            ' The editor gets its own window so it can close itself.
            s.W = dia
            s.EW = EW
            dia.Content = s
            dia.ShowMaximizeButton = False
            dia.ShowMinimizeButton = False
            dia.IsResizable = False
            dia.Header = "表间公式"
            dia.CenterOnScreen()
            dia.ShowModal()
        End If
    End Sub
End Class
