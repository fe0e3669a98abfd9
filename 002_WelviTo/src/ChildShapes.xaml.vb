' Inserts a chosen drawing shape into the active worksheet of a workbook, then closes the window
' that hosts this panel. The caller must set W and EW before either button is used. The insert
' handler holds the workbook set's lock while it reads the selection and adds the shape, releases
' the lock at a single label, and then closes W. The cancel handler only closes W.
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes

Public Class ChildShapes
    ''' <summary>
    ''' Window that hosts this panel; both handlers close it, so it must be set before either button
    ''' is clicked.
    ''' </summary>
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' Workbook whose active worksheet receives the new shape; it also supplies the lock around the
    ''' edit.
    ''' </summary>
    Public EW As IWorkbook
    Private Sub Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The lock is taken before reading window info or changing shapes, and every path through
        ' the checks below reaches the release at Exa.
        EW.WorkbookSet.GetLock()
        ' RangeSelection.Column and Row are the first column and row of the selection, so a
        ' multi-cell selection places the shape at its upper-left cell, converted to points.
        Dim X0 = EW.ActiveWorksheet.WindowInfo.ColumnToPoints(EW.ActiveWorksheet.WindowInfo.RangeSelection.Column)
        Dim Y0 = EW.ActiveWorksheet.WindowInfo.RowToPoints(EW.ActiveWorksheet.WindowInfo.RangeSelection.Row)
        ' Options are tested in order and the first checked one wins, because each adds a 50 by 50
        ' point shape at (X0, Y0) and jumps straight to Exa. If none is checked, nothing is added,
        ' but the lock is still released and the window still closed.
        If P01.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.RectangleShape, X0, Y0, 50, 50) : GoTo Exa
        If P02.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.RoundedRectangleShape, X0, Y0, 50, 50) : GoTo Exa
        If P03.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.OvalShape, X0, Y0, 50, 50) : GoTo Exa
        If P04.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.DiamondShape, X0, Y0, 50, 50) : GoTo Exa
        If P05.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.TriangleShape, X0, Y0, 50, 50) : GoTo Exa
        If P06.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.RightArrowShape, X0, Y0, 50, 50) : GoTo Exa
        If P07.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.LeftArrowShape, X0, Y0, 50, 50) : GoTo Exa
        If P08.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.UpArrowShape, X0, Y0, 50, 50) : GoTo Exa
        If P09.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.DownArrowShape, X0, Y0, 50, 50) : GoTo Exa
        If P10.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.DoubleArrowShape, X0, Y0, 50, 50) : GoTo Exa
        If P11.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.StarShape16Point, X0, Y0, 50, 50) : GoTo Exa
        If P12.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.StarShape32Point, X0, Y0, 50, 50) : GoTo Exa
        If P13.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.FlowChartProcess, X0, Y0, 50, 50) : GoTo Exa
        If P14.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.FlowChartCard, X0, Y0, 50, 50) : GoTo Exa
        If P15.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.FlowChartPredefinedProcess, X0, Y0, 50, 50) : GoTo Exa
        If P16.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.FlowChartPreparation, X0, Y0, 50, 50) : GoTo Exa
        If P17.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.FlowChartDecision, X0, Y0, 50, 50) : GoTo Exa
        If P18.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.FlowChartStartEnd, X0, Y0, 50, 50) : GoTo Exa
        If P19.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.HeartShape, X0, Y0, 50, 50) : GoTo Exa
        If P20.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.SmileyFaceShape, X0, Y0, 50, 50) : GoTo Exa
        If P21.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.SunShape, X0, Y0, 50, 50) : GoTo Exa
        If P22.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.MoonShape, X0, Y0, 50, 50) : GoTo Exa
        If P23.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.LightningBoltShape, X0, Y0, 50, 50) : GoTo Exa
        If P24.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.FlowChartOnPageConnector, X0, Y0, 50, 50) : GoTo Exa
        If P25.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.Horizontal34DegreeScrollShape, X0, Y0, 50, 50) : GoTo Exa
        If P26.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.PlusSignShape, X0, Y0, 50, 50) : GoTo Exa
        If P27.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.LeftBracketShape, X0, Y0, 50, 50) : GoTo Exa
        If P28.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.RightBracketShape, X0, Y0, 50, 50) : GoTo Exa
        If P29.IsChecked Then EW.ActiveWorksheet.Shapes.AddShape(AutoShapeType.LeftBraceShape, X0, Y0, 50, 50) : GoTo Exa

        ' The line option ignores the selection and always draws from point (1, 1) to (100, 100)
        ' on the sheet.
        If P30.IsChecked Then EW.ActiveWorksheet.Shapes.AddLine(1, 1, 100, 100) : GoTo Exa

Exa:
        EW.WorkbookSet.ReleaseLock()

        ' Closing comes after the lock is released, so the window is dismissed whether or not a
        ' shape was added.
        W.Close()
    End Sub
    ''' <summary>
    ''' Cancel leaves the workbook untouched and takes no lock.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub
End Class
