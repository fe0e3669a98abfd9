' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Windows.WPF): WorkbookView and FormulaBar as plain WPF controls; no grid is drawn and nothing is printed.
Imports SpreadsheetGear.Printing
Imports SpreadsheetGear.Shapes

Namespace SpreadsheetGear.Windows.Controls
    Public Delegate Sub ActiveTabChangingEventHandler(sender As Object, e As ActiveTabChangingEventArgs)

    ''' <summary>Holds a workbook for the program and raises the view's events; shows only the active sheet's name.</summary>
    Public Class WorkbookView
        Inherits ContentControl
        Private _book As IWorkbook
        Private Shared _clip As IRange
        Private Shared _cut As Boolean
        Private ReadOnly _label As New TextBlock With {.Margin = New Thickness(6), .Foreground = Brushes.Gray}

        Public Event ActiveTabChanging As ActiveTabChangingEventHandler
        Public Event Calculate As EventHandler(Of CalculateEventArgs)
        Public Event CellBeginEdit As EventHandler(Of CellBeginEditEventArgs)
        Public Event CellEndEdit As EventHandler(Of CellEndEditEventArgs)
        Public Event RangeChanged As EventHandler(Of RangeChangedEventArgs)
        Public Event RangeSelectionChanged As EventHandler(Of RangeSelectionChangedEventArgs)
        ''' <summary>Raised when a form control is clicked; the placeholder shows none, so it is never raised here.</summary>
        Public Event ShapeAction As EventHandler(Of ShapeActionEventArgs)
        Public Event ShowError As EventHandler(Of ShowErrorEventArgs)

        ''' <summary>Starts with a new workbook of one sheet in a workbook set of its own.</summary>
        Public Sub New()
            Content = New Border With {.Child = _label, .Background = Brushes.White, .BorderBrush = Brushes.LightGray, .BorderThickness = New Thickness(1)}
            Focusable = True
            ActiveWorkbook = Factory.GetWorkbookSet(System.Globalization.CultureInfo.CurrentCulture).Workbooks.Add()
        End Sub

        Public Property ActiveWorkbook As IWorkbook
            Get
                Return _book
            End Get
            Set(value As IWorkbook)
                If _book IsNot Nothing Then
                    RemoveHandler _book.ActiveSheetChanging, AddressOf OnSheetChanging
                    RemoveHandler _book.SelectionChanged, AddressOf OnSelectionChanged
                    RemoveHandler _book.WorkbookSet.Calculated, AddressOf OnCalculated
                End If
                _book = value
                If _book IsNot Nothing Then
                    AddHandler _book.ActiveSheetChanging, AddressOf OnSheetChanging
                    AddHandler _book.SelectionChanged, AddressOf OnSelectionChanged
                    AddHandler _book.WorkbookSet.Calculated, AddressOf OnCalculated
                End If
                ShowSheet()
            End Set
        End Property
        Public ReadOnly Property ActiveWorkbookSet As IWorkbookSet
            Get
                Return _book?.WorkbookSet
            End Get
        End Property
        Public ReadOnly Property ActiveWorkbookWindowInfo As IWorkbookWindowInfo
            Get
                Return _book?.WindowInfo
            End Get
        End Property
        Public ReadOnly Property ActiveWorksheet As IWorksheet
            Get
                Return _book?.ActiveWorksheet
            End Get
        End Property
        Public Property ActiveSheet As ISheet
            Get
                Return _book?.ActiveSheet
            End Get
            Set(value As ISheet)
                value?.Select()
            End Set
        End Property
        Public ReadOnly Property RangeSelection As IRange
            Get
                Return ActiveWorksheet?.WindowInfo.RangeSelection
            End Get
        End Property
        ''' <summary>Shapes cannot be selected in the placeholder: always Nothing.</summary>
        Public ReadOnly Property ShapeSelection As IShapeRange
            Get
                Return Nothing
            End Get
        End Property
        Public Property AllowEditCommands As Boolean = True
        Public ReadOnly Property IsEditing As Boolean

        Public Sub GetLock()
            ActiveWorkbookSet.GetLock()
        End Sub
        ''' <summary>When the last lock is released, a workbook changed under automatic calculation is recalculated (raising Calculate).</summary>
        Public Sub ReleaseLock()
            Dim wbs = ActiveWorkbookSet
            wbs.ReleaseLock()
            If Not wbs.HasLock AndAlso wbs.Calculation = Calculation.Automatic AndAlso _book.Dirty Then wbs.Calculate()
        End Sub

        Public Sub BeginEdit()
            _IsEditing = True
            RaiseEvent CellBeginEdit(Me, New CellBeginEditEventArgs)
        End Sub
        Public Sub EndEdit()
            If Not _IsEditing Then Return
            _IsEditing = False
            RaiseEvent CellEndEdit(Me, New CellEndEditEventArgs(RangeSelection(0, 0)))
        End Sub

        ''' <summary>Keeps the selection for Paste and puts its text on the clipboard.</summary>
        Public Sub Copy()
            _clip = RangeSelection
            _cut = False
            Try
                Clipboard.SetText(String.Join(vbCrLf, Enumerable.Range(0, _clip.RowCount).Select(Function(i) String.Join(vbTab, Enumerable.Range(0, _clip.ColumnCount).Select(Function(j) _clip(i, j).Text)))))
            Catch
            End Try
        End Sub
        ''' <summary>Like Copy; the next paste moves the cells: what it does not cover of the source is emptied.</summary>
        Public Sub Cut()
            Copy()
            _cut = True
        End Sub
        Public Sub Paste()
            PasteSpecial(PasteType.All, PasteOperation.None, False, False)
        End Sub
        ''' <summary>Pastes what Copy kept, or else the clipboard's text as entries, at the selection; raises RangeChanged, or ShowError on failure.</summary>
        Public Sub PasteSpecial(pasteType As PasteType, pasteOperation As PasteOperation, skipBlanks As Boolean, transpose As Boolean)
            Dim target = RangeSelection
            Try
                Dim changed As IRange
                If _clip IsNot Nothing Then
                    _clip.Copy(target(0, 0), pasteType, pasteOperation, skipBlanks, transpose)
                    changed = New IRange(target.Sheet, New SpreadsheetGear.Rect(target.Row, target.Column, target.Row + _clip.RowCount - 1, target.Column + _clip.ColumnCount - 1))
                    If _cut Then
                        For Each p In _clip.Positions(_clip.R, True).ToList()
                            If _clip.Sheet IsNot target.Sheet OrElse Not changed.R.Contains(p.Row, p.Col) Then _clip.Sheet.CellMap.Remove(IWorksheet.Key(p.Row, p.Col))
                        Next
                        _clip.Sheet.Book.Changed()
                        _clip = Nothing
                        _cut = False
                    End If
                Else
                    Dim lines = Clipboard.GetText().Replace(vbCrLf, vbLf).TrimEnd(ChrW(10)).Split(ChrW(10))
                    For i = 0 To lines.Length - 1
                        Dim parts = lines(i).Split(ChrW(9))
                        For j = 0 To parts.Length - 1
                            target(i, j).Formula = parts(j)
                        Next
                    Next
                    changed = New IRange(target.Sheet, New SpreadsheetGear.Rect(target.Row, target.Column, target.Row + lines.Length - 1, target.Column + Math.Max(0, lines.Max(Function(l) l.Split(ChrW(9)).Length) - 1)))
                End If
                RaiseEvent RangeChanged(Me, New RangeChangedEventArgs(changed))
            Catch ex As Exception
                Dim e As New ShowErrorEventArgs With {.Caption = "SpreadsheetGear", .Message = ex.Message}
                RaiseEvent ShowError(Me, e)
                If Not e.Handled Then MessageBox.Show(e.Message, e.Caption)
            End Try
        End Sub

        ''' <summary>The cell's top-left corner in the control, in device-independent pixels.</summary>
        Public Function RangeToLocation(row As Integer, column As Integer, ByRef x As Double, ByRef y As Double) As Boolean
            Dim ws = ActiveWorksheet
            x = ws.ColsPoints(0, column - 1) * 96 / 72
            y = ws.RowsPoints(0, row - 1) * 96 / 72
            Return True
        End Function

        Public Sub Print(showPrintDialog As Boolean)
            Print(PrintWhat.Sheet, showPrintDialog)
        End Sub
        Public Sub Print(printWhat As PrintWhat, showPrintDialog As Boolean)
            NotPrinted()
        End Sub
        Public Sub PrintPreview()
            PrintPreview(PrintWhat.Sheet)
        End Sub
        Public Sub PrintPreview(printWhat As PrintWhat)
            NotPrinted()
        End Sub
        Private Shared Sub NotPrinted()
            MessageBox.Show("This build uses a stand-in for the spreadsheet control, which draws no sheet: nothing was printed.", "Print")
        End Sub

        Private Sub ShowSheet()
            _label.Text = If(ActiveWorksheet Is Nothing, "", "[" & ActiveWorksheet.Name & "]  (spreadsheet stand-in: the sheet is not drawn)")
        End Sub
        Private Sub OnSheetChanging(sheet As ISheet)
            RaiseEvent ActiveTabChanging(Me, New ActiveTabChangingEventArgs)
            Dispatcher.BeginInvoke(New Action(AddressOf ShowSheet))
        End Sub
        Private Sub OnSelectionChanged(range As IRange)
            RaiseEvent RangeSelectionChanged(Me, New RangeSelectionChangedEventArgs(range))
        End Sub
        Private Sub OnCalculated(sender As Object, e As EventArgs)
            RaiseEvent Calculate(Me, New CalculateEventArgs)
        End Sub
        ''' <summary>The colour of the selection's frame (a form template's SELCOLOR); Nothing for the view's own.</summary>
        Public Property SelectionColor As System.Windows.Media.Color?
    End Class

    ''' <summary>The formula bar of a WorkbookView; a plain placeholder here.</summary>
    Public Class FormulaBar
        Inherits Control
    End Class

    Public Class ActiveTabChangingEventArgs
        Inherits EventArgs
    End Class
    Public Class CalculateEventArgs
        Inherits EventArgs
    End Class
    Public Class CellBeginEditEventArgs
        Inherits EventArgs
    End Class
    Public Class CellEndEditEventArgs
        Inherits EventArgs
        Public Sub New(activeCell As IRange)
            Me.ActiveCell = activeCell
        End Sub
        Public ReadOnly Property ActiveCell As IRange
    End Class
    Public Class RangeChangedEventArgs
        Inherits EventArgs
        Public Sub New(range As IRange)
            Me.Range = range
        End Sub
        Public ReadOnly Property Range As IRange
    End Class
    Public Class RangeSelectionChangedEventArgs
        Inherits EventArgs
        Public Sub New(rangeSelection As IRange)
            Me.RangeSelection = rangeSelection
        End Sub
        Public ReadOnly Property RangeSelection As IRange
    End Class
    Public Class ShapeActionEventArgs
        Inherits EventArgs
        Public Sub New(shape As IShape)
            Me.Shape = shape
        End Sub
        Public ReadOnly Property Shape As IShape
    End Class
    Public Class ShowErrorEventArgs
        Inherits EventArgs
        Public Property Caption As String
        Public Property Message As String
        Public Property Handled As Boolean
    End Class
End Namespace
