' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Windows.WPF): WorkbookView and FormulaBar as plain WPF controls: the active sheet drawn plainly, selection and typing, the view's events; print and preview show that drawing of the print area, with no page layout.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports SpreadsheetGear.Printing
Imports SpreadsheetGear.Shapes
Imports CellRect = SpreadsheetGear.Rect
Imports WColor = System.Windows.Media.Color
Imports WRect = System.Windows.Rect

Namespace SpreadsheetGear.Windows.Controls
    Public Delegate Sub ActiveTabChangingEventHandler(sender As Object, e As ActiveTabChangingEventArgs)

    ''' <summary>
    ''' Holds a workbook and shows its active sheet plainly: the cells with their text, fill, borders and sizes, merges, shapes,
    ''' row and column headings and the sheet tabs. The mouse and the keys select cells, typing (or F2, or a double click) edits the
    ''' active cell, and the view raises its events as it goes.
    ''' </summary>
    Public Class WorkbookView
        Inherits ContentControl
        Private _book As IWorkbook
        Private Shared _clip As IRange
        Private Shared _cut As Boolean
        ''' <summary>The headings' size: none where the sheet's window hides its headings.</summary>
        Private ReadOnly Property HeaderWidth As Double
            Get
                Return If(ActiveWorksheet Is Nothing OrElse ActiveWorksheet.WindowInfo.DisplayHeadings, 40, 0)
            End Get
        End Property
        Private ReadOnly Property HeaderHeight As Double
            Get
                Return If(ActiveWorksheet Is Nothing OrElse ActiveWorksheet.WindowInfo.DisplayHeadings, 20, 0)
            End Get
        End Property
        Private ReadOnly _panel As SheetPanel
        Private ReadOnly _vBar As New ScrollBar With {.Orientation = Orientation.Vertical}
        Private ReadOnly _hBar As New ScrollBar With {.Orientation = Orientation.Horizontal}
        Private ReadOnly _tabs As New StackPanel With {.Orientation = Orientation.Horizontal}
        Private ReadOnly _editor As New TextBox With {.Visibility = Visibility.Collapsed, .BorderBrush = Brushes.DarkGreen, .BorderThickness = New Thickness(2), .Padding = New Thickness(0)}
        Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
        ''' <summary>Per sheet, the first row and column shown below and right of the frozen panes.</summary>
        Private ReadOnly _scroll As New Dictionary(Of IWorksheet, (Row As Integer, Col As Integer))
        ''' <summary>Where a selection by mouse or Shift started, and its moving corner.</summary>
        Private _anchor, _corner As (Row As Integer, Col As Integer)
        ''' <summary>0 none; dragging over 1 cells, 2 row headings, 3 column headings.</summary>
        Private _drag As Integer
        Private _shapes As IShapeRange
        Private _pressed As IShape
        ''' <summary>Editing began by typing: the arrow keys end it, as in a spreadsheet.</summary>
        Private _typed As Boolean
        Private _committing, _pending As Boolean
        Private _signature As String = ""
        Private _tabsKey As String = ""
        Private ReadOnly _brushes As New Dictionary(Of Integer, Brush)
        Private ReadOnly _pens As New Dictionary(Of String, Pen)
        Private ReadOnly _faces As New Dictionary(Of String, Typeface)
        Private ReadOnly _pictures As New Dictionary(Of Byte(), ImageSource)

        Public Event ActiveTabChanging As ActiveTabChangingEventHandler
        Public Event Calculate As EventHandler(Of CalculateEventArgs)
        Public Event CellBeginEdit As EventHandler(Of CellBeginEditEventArgs)
        Public Event CellEndEdit As EventHandler(Of CellEndEditEventArgs)
        Public Event RangeChanged As EventHandler(Of RangeChangedEventArgs)
        Public Event RangeSelectionChanged As EventHandler(Of RangeSelectionChangedEventArgs)
        ''' <summary>Raised when a form control (button, check box, label, ...) is clicked.</summary>
        Public Event ShapeAction As EventHandler(Of ShapeActionEventArgs)
        Public Event ShowError As EventHandler(Of ShowErrorEventArgs)
        ''' <summary>Raised after the view was drawn again or the entry being typed changed (the formula bar follows it).</summary>
        Friend Event Refreshed As EventHandler

        ''' <summary>Starts with a new workbook of one sheet in a workbook set of its own.</summary>
        Public Sub New()
            _panel = New SheetPanel(Me)
            Dim root As New Grid
            root.ColumnDefinitions.Add(New ColumnDefinition)
            root.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition)
            root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            root.Children.Add(_panel)
            Grid.SetColumn(_vBar, 1)
            root.Children.Add(_vBar)
            Dim bottom As New DockPanel
            DockPanel.SetDock(_tabs, Dock.Left)
            bottom.Children.Add(_tabs)
            bottom.Children.Add(_hBar)
            Grid.SetRow(bottom, 1)
            root.Children.Add(bottom)
            Content = root
            Background = Brushes.White
            Focusable = True
            FocusVisualStyle = Nothing
            Panel.SetZIndex(_editor, 1)
            _panel.Children.Add(_editor)
            AddHandler _vBar.Scroll, Sub(s, e) SetScroll(CInt(Math.Round(e.NewValue)), Scroll.Col)
            AddHandler _hBar.Scroll, Sub(s, e) SetScroll(Scroll.Row, CInt(Math.Round(e.NewValue)))
            AddHandler _panel.MouseLeftButtonDown, AddressOf PanelMouseDown
            AddHandler _panel.MouseRightButtonDown, AddressOf PanelMouseDown
            AddHandler _panel.MouseMove, AddressOf PanelMouseMove
            AddHandler _panel.MouseLeftButtonUp, AddressOf PanelMouseUp
            AddHandler _panel.SizeChanged, Sub(s, e) Refresh()
            AddHandler _editor.TextChanged, Sub(s, e) RaiseEvent Refreshed(Me, EventArgs.Empty)
            AddHandler _editor.LostKeyboardFocus, AddressOf EditorLostFocus
            ' Code may change the workbook without the view's lock: a change of the model is looked for a few times a second.
            AddHandler _timer.Tick, Sub(s, e)
                                        If Signature() <> _signature Then Refresh()
                                    End Sub
            AddHandler Loaded, Sub(s, e) _timer.Start()
            AddHandler Unloaded, Sub(s, e) _timer.Stop()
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
                StopEditing()
                _scroll.Clear()
                _pictures.Clear()
                _shapes = Nothing
                Refresh()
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
        ''' <summary>The colour of the selection's frame (a form template's SELCOLOR); Nothing for the view's own.</summary>
        Public Property SelectionColor As System.Windows.Media.Color?
        ''' <summary>The shape last clicked, until a cell is clicked; Nothing when none is.</summary>
        Public ReadOnly Property ShapeSelection As IShapeRange
            Get
                Return _shapes
            End Get
        End Property
        ''' <summary>Whether Ctrl+C, Ctrl+X and Ctrl+V copy, cut and paste.</summary>
        Public Property AllowEditCommands As Boolean = True
        Public ReadOnly Property IsEditing As Boolean

        Public Sub GetLock()
            ActiveWorkbookSet.GetLock()
        End Sub
        ''' <summary>When the last lock is released, a workbook changed under automatic calculation is recalculated (raising Calculate); the view is drawn again.</summary>
        Public Sub ReleaseLock()
            Dim wbs = ActiveWorkbookSet
            wbs.ReleaseLock()
            If Not wbs.HasLock AndAlso wbs.Calculation = Calculation.Automatic AndAlso _book.Dirty Then wbs.Calculate()
            Refresh()
        End Sub

#Region "Editing"
        ''' <summary>Edits the active cell, starting from what it holds.</summary>
        Public Sub BeginEdit()
            StartEdit(Nothing, True)
        End Sub
        ''' <summary>Enters what was typed into the active cell; an entry the cell refuses is dropped.</summary>
        Public Sub EndEdit()
            If _IsEditing AndAlso Not _committing AndAlso Not FinishEdit() Then StopEditing()
        End Sub

        ''' <summary>The active cell: the top-left cell of the selection.</summary>
        Private Function ActiveCell() As IRange
            Dim sel = ActiveWorksheet.Selection
            Return New IRange(ActiveWorksheet, New CellRect(sel.R1, sel.C1, sel.R1, sel.C1))
        End Function

        ''' <summary>The entry as the cell holds it; text that would be read as something else gets its leading apostrophe back.</summary>
        Friend Function EntryText() As String
            Dim cell = ActiveCell()
            Dim f = cell.Formula
            If cell.HasFormula OrElse cell.ValueType <> SpreadsheetGear.ValueType.Text Then Return f
            If f.StartsWith("=") OrElse f.StartsWith("'") OrElse (f <> "" AndAlso TypeOf cell.ParseEntry(f) IsNot String) Then Return "'" & f
            Return f
        End Function

        ''' <summary>What the formula bar shows: the entry being typed, or the active cell's.</summary>
        Friend ReadOnly Property EntryShown As String
            Get
                If _IsEditing Then Return _editor.Text
                Return If(ActiveWorksheet Is Nothing, "", EntryText())
            End Get
        End Property
        Friend WriteOnly Property EditText As String
            Set(value As String)
                If _editor.Text <> value Then _editor.Text = value
            End Set
        End Property

        ''' <summary>Starts editing the active cell with text (Nothing: what it holds); a locked cell of a protected sheet refuses.</summary>
        Friend Function StartEdit(text As String, focusEditor As Boolean) As Boolean
            If _IsEditing Then Return True
            If ActiveWorksheet Is Nothing Then Return False
            If Not ActiveCell().AllowEdit Then
                Complain("Operation cannot be performed on a protected worksheet.")
                Return False
            End If
            _IsEditing = True
            _typed = text IsNot Nothing AndAlso focusEditor
            RaiseEvent CellBeginEdit(Me, New CellBeginEditEventArgs)
            If Not _IsEditing Then Return False
            Dim st = ActiveWorksheet.StyleAt(ActiveWorksheet.Selection.R1, ActiveWorksheet.Selection.C1)
            _editor.FontFamily = New FontFamily(st.FontName)
            _editor.FontSize = Math.Max(1, st.FontSize * Scale())
            _editor.TextWrapping = If(st.Wrap, TextWrapping.Wrap, TextWrapping.NoWrap)
            _editor.Text = If(text, EntryText())
            _editor.Visibility = Visibility.Visible
            PlaceEditor()
            If focusEditor Then
                _editor.Focus()
                _editor.CaretIndex = _editor.Text.Length
                ' An editor just shown may take the focus only after layout.
                If Not _editor.IsKeyboardFocused Then Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub()
                                                                                                                    If Not _IsEditing Then Return
                                                                                                                    _editor.Focus()
                                                                                                                    _editor.CaretIndex = _editor.Text.Length
                                                                                                                End Sub))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Enters the text into the active cell: CellEndEdit, then the entry through the workbook (a formula must be one), the cell's
        ''' validation, RangeChanged. False when the entry was refused and editing goes on.
        ''' </summary>
        Friend Function FinishEdit() As Boolean
            If Not _IsEditing Then Return True
            If _committing Then Return False
            _committing = True
            Try
                Dim ws = ActiveWorksheet, cell = ActiveCell(), text = _editor.Text
                RaiseEvent CellEndEdit(Me, New CellEndEditEventArgs(cell))
                ' A formula is valid when the workbook can calculate it at all (an error result is still a formula).
                If text.StartsWith("=") AndAlso text.Length > 1 AndAlso ws.EvaluateValue("=ISERROR((" & text.Substring(1) & "))") Is Nothing Then
                    Complain("Invalid formula.")
                    Return False
                End If
                Dim old As Cell, ok As Boolean
                GetLock()
                Try
                    old = ws.GetCell(cell.Row, cell.Column)?.Copy()
                    cell.Formula = text
                    ok = Valid(cell)
                Finally
                    ReleaseLock()
                End Try
                If Not ok AndAlso Not Confirm(cell.Validation) Then
                    GetLock()
                    If old Is Nothing Then ws.CellMap.Remove(IWorksheet.Key(cell.Row, cell.Column)) Else ws.CellMap(IWorksheet.Key(cell.Row, cell.Column)) = old
                    ws.Book.CellChanged(ws, cell.Row, cell.Column)
                    ReleaseLock()
                    _editor.Focus()
                    Return False
                End If
                StopEditing()
                RaiseEvent RangeChanged(Me, New RangeChangedEventArgs(cell))
                Return True
            Finally
                _committing = False
            End Try
        End Function

        ''' <summary>Ends editing and drops what was typed.</summary>
        Friend Sub StopEditing()
            Dim hadFocus = _editor.IsKeyboardFocusWithin
            _IsEditing = False
            _editor.Visibility = Visibility.Collapsed
            If hadFocus Then Focus()
            Refresh()
        End Sub

        Private Sub EditorLostFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
            If Not _IsEditing OrElse _committing Then Return
            Dim target = TryCast(e.NewFocus, DependencyObject)
            ' Focus leaving for the view itself, a formula bar or another window keeps the entry open.
            If target Is Nothing OrElse Within(target, Function(d) d Is Me OrElse TypeOf d Is FormulaBar) Then Return
            EndEdit()
        End Sub

        Friend Shared Function Within(d As DependencyObject, test As Func(Of DependencyObject, Boolean)) As Boolean
            Do While d IsNot Nothing
                If test(d) Then Return True
                d = If(TryCast(d, Visual) IsNot Nothing, VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
            Loop
            Return False
        End Function

        ''' <summary>Whether the cell's value meets its data validation (a cell without one always does).</summary>
        Private Function Valid(cell As IRange) As Boolean
            If Not cell.ValidationDefined Then Return True
            Dim v = cell.Validation
            Dim value = cell.Value
            If value Is Nothing Then Return v.IgnoreBlank
            Select Case v.Type
                Case ValidationType.AnyValue
                    Return True
                Case ValidationType.List
                    If Not v.Formula1.StartsWith("=") Then Return v.Formula1.Split(","c).Any(Function(x) x.Trim() = cell.Text)
                    Dim items = cell.Worksheet.Range(v.Formula1.Substring(1))
                    Return items Is Nothing OrElse items.Cast(Of IRange)().Any(Function(x) x.Text = cell.Text)
                Case ValidationType.Custom
                    Return Not Equals(cell.Worksheet.EvaluateValue(v.Formula1), False)
                Case ValidationType.TextLength
                    Return InLimits(cell.Text.Length, v, cell.Worksheet)
                Case Else
                    If Not TypeOf value Is Double Then Return False
                    If v.Type = ValidationType.WholeNumber AndAlso CDbl(value) <> Math.Floor(CDbl(value)) Then Return False
                    Return InLimits(CDbl(value), v, cell.Worksheet)
            End Select
        End Function

        Private Function InLimits(d As Double, v As IValidation, ws As IWorksheet) As Boolean
            Dim a = Limit(v.Formula1, ws), b = Limit(v.Formula2, ws)
            If Not a.HasValue Then Return True
            Select Case v.Operator
                Case ValidationOperator.Between : Return d >= a.Value AndAlso (Not b.HasValue OrElse d <= b.Value)
                Case ValidationOperator.NotBetween : Return d < a.Value OrElse (b.HasValue AndAlso d > b.Value)
                Case ValidationOperator.EqualTo : Return d = a.Value
                Case ValidationOperator.NotEqualTo : Return d <> a.Value
                Case ValidationOperator.GreaterThan : Return d > a.Value
                Case ValidationOperator.LessThan : Return d < a.Value
                Case ValidationOperator.GreaterThanOrEqualTo : Return d >= a.Value
                Case Else : Return d <= a.Value
            End Select
        End Function

        ''' <summary>A limit as a number: a number, a date, or a formula's result.</summary>
        Private Function Limit(f As String, ws As IWorksheet) As Double?
            Dim d As Double, t As Date
            If String.IsNullOrEmpty(f) Then Return Nothing
            If f.StartsWith("=") Then
                Dim v = ws.EvaluateValue(f)
                Return If(TypeOf v Is Double, CDbl(v), CType(Nothing, Double?))
            End If
            If Double.TryParse(f, NumberStyles.Float, CultureInfo.InvariantCulture, d) OrElse Double.TryParse(f, NumberStyles.Float, _book.WorkbookSet.Culture, d) Then Return d
            If Date.TryParse(f, _book.WorkbookSet.Culture, DateTimeStyles.None, t) Then Return t.ToOADate()
            Return Nothing
        End Function

        ''' <summary>Tells of an entry its validation does not allow: Stop refuses it, Warning and Information let the user keep it.</summary>
        Private Function Confirm(v As IValidation) As Boolean
            If Not v.ShowError Then Return True
            Dim msg = If(v.ErrorMessage = "", "The value entered is not valid for this cell.", v.ErrorMessage)
            Select Case v.AlertStyle
                Case ValidationAlertStyle.Warning : Return MessageBox.Show(msg, v.ErrorTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes
                Case ValidationAlertStyle.Information : Return MessageBox.Show(msg, v.ErrorTitle, MessageBoxButton.OKCancel, MessageBoxImage.Information) = MessageBoxResult.OK
                Case Else
                    MessageBox.Show(msg, v.ErrorTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
            End Select
        End Function

        ''' <summary>Raises ShowError; unless a handler handles it, the message is shown.</summary>
        Private Sub Complain(message As String)
            Dim e As New ShowErrorEventArgs With {.Caption = "SpreadsheetGear", .Message = message}
            RaiseEvent ShowError(Me, e)
            If Not e.Handled Then MessageBox.Show(e.Message, e.Caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub

        ''' <summary>False when the sheet is protected and a cell of the range is locked.</summary>
        Private Shared Function Editable(range As IRange) As Boolean
            Dim ws = range.Worksheet, x = range.FirstArea
            If Not ws.ProtectContents Then Return True
            Dim cells = ws.CellsIn(x)
            If cells.Any(Function(kv) ws.StyleAt(CInt(kv.Key \ 16384), CInt(kv.Key Mod 16384)).Locked) Then Return False
            ' The cells that hold nothing carry their row's, column's or the sheet's format.
            Return cells.Count = CLng(x.Rows) * x.Cols OrElse Not ws.BaseStyle(x.R1, x.C1).Locked
        End Function
#End Region

#Region "Clipboard"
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
                    Dim rows = If(transpose, _clip.ColumnCount, _clip.RowCount), cols = If(transpose, _clip.RowCount, _clip.ColumnCount)
                    changed = New IRange(target.Sheet, New CellRect(target.Row, target.Column, target.Row + rows - 1, target.Column + cols - 1))
                    If Not Editable(changed) Then Complain("Operation cannot be performed on a protected worksheet.") : Return
                    _clip.Copy(target(0, 0), pasteType, pasteOperation, skipBlanks, transpose)
                    If _cut Then
                        For Each p In _clip.Positions(_clip.FirstArea, True).ToList()
                            If _clip.Sheet IsNot target.Sheet OrElse Not changed.FirstArea.Contains(p.Row, p.Col) Then _clip.Sheet.CellMap.Remove(IWorksheet.Key(p.Row, p.Col))
                        Next
                        _clip.Sheet.Book.Changed()
                        _clip = Nothing
                        _cut = False
                    End If
                Else
                    Dim lines = Clipboard.GetText().Replace(vbCrLf, vbLf).TrimEnd(ChrW(10)).Split(ChrW(10))
                    changed = New IRange(target.Sheet, New CellRect(target.Row, target.Column, target.Row + lines.Length - 1, target.Column + Math.Max(0, lines.Max(Function(l) l.Split(ChrW(9)).Length) - 1)))
                    If Not Editable(changed) Then Complain("Operation cannot be performed on a protected worksheet.") : Return
                    For i = 0 To lines.Length - 1
                        Dim parts = lines(i).Split(ChrW(9))
                        For j = 0 To parts.Length - 1
                            target(i, j).Formula = parts(j)
                        Next
                    Next
                End If
                RaiseEvent RangeChanged(Me, New RangeChangedEventArgs(changed))
            Catch ex As Exception
                Complain(ex.Message)
            End Try
            Refresh()
        End Sub
#End Region

#Region "Geometry"
        ''' <summary>Device-independent pixels per point at the sheet's zoom.</summary>
        Private Function Scale() As Double
            Return 96.0 / 72 * Math.Max(10, ActiveWorksheet.WindowInfo.Zoom) / 100
        End Function

        Private ReadOnly Property Scroll As (Row As Integer, Col As Integer)
            Get
                Dim ws = ActiveWorksheet
                Dim s As (Row As Integer, Col As Integer) = Nothing
                _scroll.TryGetValue(ws, s)
                Return (Math.Max(s.Row, ws.Freeze.Rows), Math.Max(s.Col, ws.Freeze.Cols))
            End Get
        End Property
        Private Sub SetScroll(row As Integer, col As Integer)
            _scroll(ActiveWorksheet) = (Math.Max(0, Math.Min(row, A1.MaxRow)), Math.Max(0, Math.Min(col, A1.MaxCol)))
            Refresh()
        End Sub

        ''' <summary>One direction of the sheet, rows (down) or columns (across): the frozen ones, the first one scrolled to, where they start
        ''' in the view, and their sizes in points.</summary>
        Private Structure Axis
            Public Frozen, First, Max As Integer
            Public Header As Double
            Public One As Func(Of Integer, Double)
            Public Many As Func(Of Integer, Integer, Double)
        End Structure
        Private Function RowAxis() As Axis
            Dim ws = ActiveWorksheet
            Return New Axis With {.Frozen = ws.Freeze.Rows, .First = Scroll.Row, .Max = A1.MaxRow, .Header = HeaderHeight, .One = AddressOf ws.RowPoints, .Many = AddressOf ws.RowsPoints}
        End Function
        Private Function ColAxis() As Axis
            Dim ws = ActiveWorksheet
            Return New Axis With {.Frozen = ws.Freeze.Cols, .First = Scroll.Col, .Max = A1.MaxCol, .Header = HeaderWidth, .One = AddressOf ws.ColPoints, .Many = AddressOf ws.ColsPoints}
        End Function

        ''' <summary>Where row or column i starts in the view (ones scrolled out lie before the end of the frozen ones).</summary>
        Private Function Start(a As Axis, i As Integer) As Double
            If i < a.Frozen Then Return a.Header + a.Many(0, i - 1) * Scale()
            Return a.Header + (a.Many(0, a.Frozen - 1) + a.Many(a.First, i - 1) - a.Many(i, a.First - 1)) * Scale()
        End Function
        Private Function FrozenEnd(a As Axis) As Double
            Return a.Header + a.Many(0, a.Frozen - 1) * Scale()
        End Function
        ''' <summary>The frozen ones, then those from the scroll position on to the far side of the view.</summary>
        Private Function Shown(a As Axis, limit As Double) As List(Of Integer)
            Dim res = Enumerable.Range(0, a.Frozen).ToList()
            Dim i = a.First, pos = FrozenEnd(a)
            Do While i <= a.Max AndAlso pos < limit AndAlso res.Count < 5000
                res.Add(i)
                pos += a.One(i) * Scale()
                i += 1
            Loop
            Return res
        End Function
        ''' <summary>The one at p in the view: -1 on the headings, the last one shown past them.</summary>
        Private Function Hit(a As Axis, p As Double, limit As Double) As Integer
            If p < a.Header Then Return -1
            Dim list = Shown(a, limit)
            For Each i In list
                If p < Start(a, i) + a.One(i) * Scale() Then Return i
            Next
            Return list.DefaultIfEmpty(0).Last()
        End Function
        ''' <summary>Where a shape at p points from the sheet's edge starts in the view (one starting in the frozen part does not scroll).</summary>
        Private Function ShapeStart(a As Axis, p As Double) As Double
            Dim frozen = a.Many(0, a.Frozen - 1)
            Return a.Header + If(p < frozen, p, p - a.Many(a.Frozen, a.First - 1)) * Scale()
        End Function

        Private Function XOf(c As Integer) As Double
            Return Start(ColAxis(), c)
        End Function
        Private Function YOf(r As Integer) As Double
            Return Start(RowAxis(), r)
        End Function
        ''' <summary>The right edge of the frozen columns and the bottom of the frozen rows.</summary>
        Private Function FrozenEdge() As Point
            Return New Point(FrozenEnd(ColAxis()), FrozenEnd(RowAxis()))
        End Function
        Private Function Box(x As CellRect) As WRect
            Dim ws = ActiveWorksheet, s = Scale()
            Dim left = XOf(x.C1), top = YOf(x.R1)
            Return New WRect(left, top, Math.Max(0, XOf(x.C2) + ws.ColPoints(x.C2) * s - left), Math.Max(0, YOf(x.R2) + ws.RowPoints(x.R2) * s - top))
        End Function
        Private Function ShownRows(height As Double) As List(Of Integer)
            Return Shown(RowAxis(), height)
        End Function
        Private Function ShownCols(width As Double) As List(Of Integer)
            Return Shown(ColAxis(), width)
        End Function

        ''' <summary>The top-left corner of a cell in the control, in device-independent pixels; False when it is out of view.</summary>
        Public Function RangeToLocation(row As Integer, column As Integer, ByRef x As Double, ByRef y As Double) As Boolean
            If ActiveWorksheet Is Nothing Then Return False
            x = XOf(column)
            y = YOf(row)
            Return x >= HeaderWidth AndAlso y >= HeaderHeight AndAlso x < _panel.ActualWidth AndAlso y < _panel.ActualHeight
        End Function

        ''' <summary>The scroll position along a that brings i into view.</summary>
        Private Function Reach(a As Axis, i As Integer, limit As Double) As Integer
            If i < a.Frozen Then Return a.First
            If i < a.First Then Return i
            Dim first = a.First
            Do While first < i AndAlso a.Many(first, i) * Scale() > limit - FrozenEnd(a)
                first += 1
            Loop
            Return first
        End Function
        ''' <summary>Scrolls so that the cell is in view.</summary>
        Private Sub ScrollTo(r As Integer, c As Integer)
            If _panel.ActualHeight <= HeaderHeight OrElse _panel.ActualWidth <= HeaderWidth Then Return
            Dim top = Reach(RowAxis(), r, _panel.ActualHeight), left = Reach(ColAxis(), c, _panel.ActualWidth)
            If top <> Scroll.Row OrElse left <> Scroll.Col Then SetScroll(top, left)
        End Sub
#End Region

#Region "Selection and keys"
        ''' <summary>The block grown until it holds every merged block it touches.</summary>
        Private Function Expand(x As CellRect) As CellRect
            Dim grown = True
            Do While grown
                grown = False
                For Each m In ActiveWorksheet.Merges
                    If x.Intersect(m).HasValue AndAlso Not (x.Contains(m.R1, m.C1) AndAlso x.Contains(m.R2, m.C2)) Then
                        x = New CellRect(Math.Min(x.R1, m.R1), Math.Min(x.C1, m.C1), Math.Max(x.R2, m.R2), Math.Max(x.C2, m.C2))
                        grown = True
                    End If
                Next
            Loop
            Return x
        End Function

        ''' <summary>Selects the block through the workbook (which raises RangeSelectionChanged) unless it is the selection already.</summary>
        Private Sub SelectBlock(x As CellRect)
            Dim ws = ActiveWorksheet
            If Not (x.EntireRows OrElse x.EntireCols) Then x = Expand(x)
            Dim sel = ws.Selection
            If x.R1 = sel.R1 AndAlso x.C1 = sel.C1 AndAlso x.R2 = sel.R2 AndAlso x.C2 = sel.C2 Then Return
            Call New IRange(ws, x).Select()
        End Sub

        Private Sub SelectDrag()
            Dim x As New CellRect(_anchor.Row, _anchor.Col, _corner.Row, _corner.Col)
            If _drag = 2 Then x = New CellRect(x.R1, 0, x.R2, A1.MaxCol)
            If _drag = 3 Then x = New CellRect(0, x.C1, A1.MaxRow, x.C2)
            SelectBlock(x)
        End Sub

        ''' <summary>A step of n rows (or columns) from i, over hidden ones.</summary>
        Private Shared Function StepOver(i As Integer, n As Integer, max As Integer, size As Func(Of Integer, Double)) As Integer
            Dim d = Math.Sign(n)
            For k = 1 To Math.Abs(n)
                Dim j = i + d
                Do While j >= 0 AndAlso j <= max AndAlso size(j) <= 0
                    j += d
                Loop
                If j < 0 OrElse j > max Then Exit For
                i = j
            Next
            Return i
        End Function

        ''' <summary>Moves the active cell (extend: the selection's moving corner) by rows and columns.</summary>
        Private Sub MoveBy(dr As Integer, dc As Integer, extend As Boolean)
            Dim ws = ActiveWorksheet, sel = ws.Selection
            If Not sel.Contains(_anchor.Row, _anchor.Col) OrElse Not sel.Contains(_corner.Row, _corner.Col) Then _anchor = (sel.R1, sel.C1) : _corner = (sel.R2, sel.C2)
            If extend Then
                _corner = (StepOver(_corner.Row, dr, A1.MaxRow, AddressOf ws.RowPoints), StepOver(_corner.Col, dc, A1.MaxCol, AddressOf ws.ColPoints))
                _drag = 1
                SelectDrag()
                _drag = 0
            Else
                Dim active = If(ws.MergeAt(sel.R1, sel.C1), New CellRect(sel.R1, sel.C1, sel.R1, sel.C1))
                Dim r = If(dr > 0, StepOver(active.R2, dr, A1.MaxRow, AddressOf ws.RowPoints), If(dr < 0, StepOver(active.R1, dr, A1.MaxRow, AddressOf ws.RowPoints), active.R1))
                Dim c = If(dc > 0, StepOver(active.C2, dc, A1.MaxCol, AddressOf ws.ColPoints), If(dc < 0, StepOver(active.C1, dc, A1.MaxCol, AddressOf ws.ColPoints), active.C1))
                If dr > 0 AndAlso r = active.R2 Then r = active.R1
                If dc > 0 AndAlso c = active.C2 Then c = active.C1
                _anchor = (r, c)
                _corner = _anchor
                SelectBlock(New CellRect(r, c, r, c))
            End If
            ScrollTo(_corner.Row, _corner.Col)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled OrElse _IsEditing OrElse ActiveWorksheet Is Nothing Then Return
            Dim shift = (Keyboard.Modifiers And ModifierKeys.Shift) <> 0, ctrl = (Keyboard.Modifiers And ModifierKeys.Control) <> 0
            Dim page = Math.Max(1, ShownRows(_panel.ActualHeight).Count - ActiveWorksheet.Freeze.Rows - 1)
            Select Case e.Key
                Case Key.Up : MoveBy(-1, 0, shift)
                Case Key.Down : MoveBy(1, 0, shift)
                Case Key.Left : MoveBy(0, -1, shift)
                Case Key.Right : MoveBy(0, 1, shift)
                Case Key.PageUp : MoveBy(-page, 0, shift)
                Case Key.PageDown : MoveBy(page, 0, shift)
                Case Key.Enter : MoveBy(If(shift, -1, 1), 0, False)
                Case Key.Tab : MoveBy(0, If(shift, -1, 1), False)
                Case Key.Home
                    Dim r = If(ctrl, 0, ActiveWorksheet.Selection.R1)
                    _anchor = (r, 0) : _corner = _anchor
                    SelectBlock(New CellRect(r, 0, r, 0))
                    ScrollTo(r, 0)
                Case Key.F2 : BeginEdit()
                Case Key.Delete : ClearSelection()
                Case Key.A, Key.C, Key.X, Key.V
                    If Not ctrl OrElse (e.Key <> Key.A AndAlso Not AllowEditCommands) Then Return
                    Select Case e.Key
                        Case Key.A : SelectBlock(New CellRect(0, 0, A1.MaxRow, A1.MaxCol))
                        Case Key.C : Copy()
                        Case Key.X : Cut()
                        Case Else : Paste()
                    End Select
                Case Else : Return
            End Select
            e.Handled = True
        End Sub

        ''' <summary>While editing: Enter and Tab enter the text and move on, Alt+Enter starts a new line, Escape drops the text;
        ''' when the entry began by typing, the arrow keys enter it and move.</summary>
        Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
            MyBase.OnPreviewKeyDown(e)
            If Not _IsEditing OrElse Not _editor.IsKeyboardFocusWithin Then Return
            Dim shift = (Keyboard.Modifiers And ModifierKeys.Shift) <> 0
            Dim pressed = If(e.Key = Key.System, e.SystemKey, e.Key)
            Dim dr = 0, dc = 0
            Select Case pressed
                Case Key.Enter
                    If (Keyboard.Modifiers And ModifierKeys.Alt) <> 0 Then
                        _editor.SelectedText = vbLf
                        _editor.CaretIndex = _editor.SelectionStart + 1
                        e.Handled = True
                        Return
                    End If
                    dr = If(shift, -1, 1)
                Case Key.Tab : dc = If(shift, -1, 1)
                Case Key.Escape
                    StopEditing()
                    e.Handled = True
                    Return
                Case Key.Up, Key.Down, Key.Left, Key.Right
                    If Not _typed Then Return
                    dr = If(pressed = Key.Up, -1, If(pressed = Key.Down, 1, 0))
                    dc = If(pressed = Key.Left, -1, If(pressed = Key.Right, 1, 0))
                Case Else
                    Return
            End Select
            e.Handled = True
            If FinishEdit() Then MoveBy(dr, dc, False)
        End Sub

        ''' <summary>Typing into the view starts editing the active cell with what was typed.</summary>
        Protected Overrides Sub OnTextInput(e As TextCompositionEventArgs)
            MyBase.OnTextInput(e)
            If e.Handled OrElse _IsEditing OrElse ActiveWorksheet Is Nothing OrElse String.IsNullOrEmpty(e.Text) OrElse Char.IsControl(e.Text(0)) Then Return
            If (Keyboard.Modifiers And (ModifierKeys.Control Or ModifierKeys.Alt)) <> 0 Then Return
            StartEdit(e.Text, True)
            e.Handled = True
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnMouseWheel(e)
            If e.Handled OrElse ActiveWorksheet Is Nothing Then Return
            SetScroll(Scroll.Row - Math.Sign(e.Delta) * 3, Scroll.Col)
            e.Handled = True
        End Sub

        ''' <summary>Delete: empties the selected cells, or deletes the selected shape.</summary>
        Private Sub ClearSelection()
            Dim ws = ActiveWorksheet
            If _shapes IsNot Nothing Then
                If ws.ProtectContents AndAlso _shapes(0).Locked Then Complain("Operation cannot be performed on a protected worksheet.") : Return
                _shapes.Delete()
                _shapes = Nothing
                Refresh()
                Return
            End If
            Dim rg = RangeSelection
            If Not Editable(rg) Then Complain("Operation cannot be performed on a protected worksheet.") : Return
            GetLock()
            rg.ClearContents()
            ReleaseLock()
            RaiseEvent RangeChanged(Me, New RangeChangedEventArgs(rg))
        End Sub
#End Region

#Region "Mouse"
        Private Function ShapeAt(source As Object) As IShape
            Dim d = TryCast(source, DependencyObject)
            Do While d IsNot Nothing AndAlso d IsNot _panel
                Dim f = TryCast(d, FrameworkElement)
                If f IsNot Nothing AndAlso TypeOf f.Tag Is IShape AndAlso f.Parent Is _panel.Layer Then Return DirectCast(f.Tag, IShape)
                d = VisualTreeHelper.GetParent(d)
            Loop
            Return Nothing
        End Function

        Private Sub PanelMouseDown(sender As Object, e As MouseButtonEventArgs)
            Dim ws = ActiveWorksheet
            If ws Is Nothing OrElse Within(TryCast(e.OriginalSource, DependencyObject), Function(d) d Is _editor) Then Return
            If _IsEditing AndAlso Not FinishEdit() Then e.Handled = True : Return
            Focus()
            Dim shape = ShapeAt(e.OriginalSource)
            _pressed = If(e.ChangedButton = MouseButton.Left, shape, Nothing)
            If shape IsNot Nothing OrElse _shapes IsNot Nothing Then
                _shapes = If(shape Is Nothing, Nothing, New IShapeRange({shape}))
                Refresh()
                If shape IsNot Nothing Then e.Handled = True : Return
            End If
            Dim p = e.GetPosition(_panel), r = Hit(RowAxis(), p.Y, _panel.ActualHeight), c = Hit(ColAxis(), p.X, _panel.ActualWidth)
            If e.ChangedButton = MouseButton.Right Then
                ' The context menu works on the selection; a click outside it selects the cell first.
                If r >= 0 AndAlso c >= 0 AndAlso Not ws.Selection.Contains(r, c) Then
                    _anchor = (r, c) : _corner = _anchor
                    SelectBlock(New CellRect(r, c, r, c))
                End If
                Return
            End If
            If r < 0 AndAlso c < 0 Then
                SelectBlock(New CellRect(0, 0, A1.MaxRow, A1.MaxCol))
                e.Handled = True
                Return
            End If
            If e.ClickCount = 2 AndAlso r >= 0 AndAlso c >= 0 Then
                BeginEdit()
                e.Handled = True
                Return
            End If
            _drag = If(r < 0, 3, If(c < 0, 2, 1))
            If (Keyboard.Modifiers And ModifierKeys.Shift) = 0 OrElse Not ws.Selection.Contains(_anchor.Row, _anchor.Col) Then _anchor = (Math.Max(r, 0), Math.Max(c, 0))
            _corner = (Math.Max(r, 0), Math.Max(c, 0))
            SelectDrag()
            If Not _IsEditing Then _panel.CaptureMouse()
            e.Handled = True
        End Sub

        Private Sub PanelMouseMove(sender As Object, e As MouseEventArgs)
            If _drag = 0 OrElse _IsEditing OrElse Not _panel.IsMouseCaptured OrElse e.LeftButton <> MouseButtonState.Pressed Then Return
            Dim p = e.GetPosition(_panel)
            ' Dragging past the bottom or the right edge scrolls on.
            If p.Y > _panel.ActualHeight AndAlso _drag <> 3 Then SetScroll(Scroll.Row + 1, Scroll.Col)
            If p.X > _panel.ActualWidth AndAlso _drag <> 2 Then SetScroll(Scroll.Row, Scroll.Col + 1)
            Dim r = Hit(RowAxis(), Math.Max(p.Y, HeaderHeight), _panel.ActualHeight), c = Hit(ColAxis(), Math.Max(p.X, HeaderWidth), _panel.ActualWidth)
            _corner = (If(_drag = 3, _corner.Row, r), If(_drag = 2, _corner.Col, c))
            SelectDrag()
        End Sub

        ''' <summary>Ends a drag; a form control pressed and released is clicked. The event goes on to the view's handlers.</summary>
        Private Sub PanelMouseUp(sender As Object, e As MouseButtonEventArgs)
            _drag = 0
            If _panel.IsMouseCaptured Then _panel.ReleaseMouseCapture()
            Dim shape = _pressed
            _pressed = Nothing
            If shape IsNot Nothing AndAlso shape Is ShapeAt(e.OriginalSource) Then Dispatcher.BeginInvoke(New Action(Sub() ShapeClicked(shape)))
        End Sub

        ''' <summary>A click on a form control: a check box turns over (and writes its linked cell); ShapeAction is raised.</summary>
        Private Sub ShapeClicked(shape As IShape)
            If shape.Type <> ShapeType.FormControl Then Return
            If shape.FormControlType = FormControlType.CheckBox Then
                shape.ControlFormat.Value = If(shape.ControlFormat.Value = 1, 0, 1)
                Dim linked = If(shape.ControlFormat.LinkedCell = "", Nothing, ActiveWorksheet.Range(shape.ControlFormat.LinkedCell))
                If linked IsNot Nothing Then
                    GetLock()
                    linked.Value = (shape.ControlFormat.Value = 1)
                    ReleaseLock()
                    RaiseEvent RangeChanged(Me, New RangeChangedEventArgs(linked))
                End If
                Refresh()
            End If
            RaiseEvent ShapeAction(Me, New ShapeActionEventArgs(shape))
        End Sub

        Private Sub SwitchTo(ws As IWorksheet)
            If ws Is ActiveWorksheet OrElse (_IsEditing AndAlso Not FinishEdit()) Then Return
            ' Selecting on the other sheet activates it (ActiveTabChanging) and raises RangeSelectionChanged.
            ws.WindowInfo.RangeSelection.Select()
        End Sub
#End Region

#Region "Model events"
        Private Sub OnSheetChanging(sheet As ISheet)
            RaiseEvent ActiveTabChanging(Me, New ActiveTabChangingEventArgs)
            If _IsEditing Then StopEditing()
            _shapes = Nothing
            Refresh()
        End Sub
        Private Sub OnSelectionChanged(range As IRange)
            RaiseEvent RangeSelectionChanged(Me, New RangeSelectionChangedEventArgs(range))
            ' A cell selected by code (or the keys) is scrolled into view.
            Dim sel = ActiveWorksheet.Selection
            If _drag = 0 AndAlso Not (sel.EntireRows OrElse sel.EntireCols) Then ScrollTo(sel.R1, sel.C1)
            Refresh()
        End Sub
        Private Sub OnCalculated(sender As Object, e As EventArgs)
            RaiseEvent Calculate(Me, New CalculateEventArgs)
            Refresh()
        End Sub
#End Region

#Region "Drawing"
        ''' <summary>What the view shows, in short: when it differs from what was drawn, the view is drawn again.</summary>
        Private Function Signature() As String
            Dim ws = ActiveWorksheet
            If ws Is Nothing Then Return ""
            Dim sel = ws.Selection
            Return String.Join(",", _book.Version, _book.ActiveIndex, _book.SheetList.Count, sel.R1, sel.C1, sel.R2, sel.C2, ws.WindowInfo.Zoom, _book.WindowInfo.DisplayWorkbookTabs,
                               ws.WindowInfo.DisplayHeadings, ws.WindowInfo.DisplayGridlines, ws.WindowInfo.DisplayZeros, _book.WindowInfo.DisplayHorizontalScrollBar, _book.WindowInfo.DisplayVerticalScrollBar, SelectionColor,
                               ws.ShapeList.Count, ws.HiddenRows.Count, ws.HiddenCols.Count, ws.Freeze.Rows, ws.Freeze.Cols)
        End Function

        ''' <summary>Draws the view again once the current work is done.</summary>
        Private Sub Refresh()
            If _pending Then Return
            _pending = True
            Dispatcher.BeginInvoke(DispatcherPriority.Render, New Action(AddressOf Redraw))
        End Sub

        Private Sub Redraw()
            _pending = False
            _signature = Signature()
            Try
                ShowTabs()
                If ActiveWorksheet IsNot Nothing Then
                    ShowBars()
                    ShowShapes()
                    PlaceEditor()
                End If
            Catch
            End Try
            _panel.InvalidateVisual()
            RaiseEvent Refreshed(Me, EventArgs.Empty)
        End Sub

        Private Sub ShowTabs()
            Dim shown = _book IsNot Nothing AndAlso _book.WindowInfo.DisplayWorkbookTabs
            _tabs.Visibility = If(shown, Visibility.Visible, Visibility.Collapsed)
            If Not shown Then Return
            Dim key = String.Join("|", _book.SheetList.Select(Function(s) Runtime.CompilerServices.RuntimeHelpers.GetHashCode(s) & s.Name & CInt(s.Visible))) & "|" & _book.ActiveIndex
            If key = _tabsKey Then Return
            _tabsKey = key
            _tabs.Children.Clear()
            For Each ws In _book.SheetList.Where(Function(s) s.Visible = SheetVisibility.Visible)
                Dim sheet = ws
                Dim tab As New SheetTab(sheet.Name, sheet Is ActiveWorksheet)
                AddHandler tab.MouseLeftButtonDown, Sub(s, e) SwitchTo(sheet)
                _tabs.Children.Add(tab)
            Next
        End Sub

        Private Sub ShowBars()
            Dim ws = ActiveWorksheet, used = ws.UsedRange.FirstArea, sel = ws.Selection
            ShowBar(_vBar, RowAxis(), Math.Max(used.R2, sel.R1), _panel.ActualHeight)
            ShowBar(_hBar, ColAxis(), Math.Max(used.C2, sel.C1), _panel.ActualWidth)
            _vBar.Visibility = If(_book.WindowInfo.DisplayVerticalScrollBar, Visibility.Visible, Visibility.Collapsed)
            _hBar.Visibility = If(_book.WindowInfo.DisplayHorizontalScrollBar, Visibility.Visible, Visibility.Collapsed)
        End Sub
        ''' <summary>A scroll bar over the rows (columns) from the frozen ones to one past the last used or selected.</summary>
        Private Sub ShowBar(bar As ScrollBar, a As Axis, last As Integer, limit As Double)
            Dim page = Math.Max(1, Shown(a, limit).Count - a.Frozen - 1)
            bar.Minimum = a.Frozen
            bar.Maximum = Math.Max(a.First, last + 1)
            bar.ViewportSize = page
            bar.LargeChange = page
            bar.SmallChange = 1
            bar.Value = a.First
        End Sub

        ''' <summary>Shapes as plain elements: pictures, buttons, check boxes, labels, text boxes, rectangles and lines.</summary>
        Private Sub ShowShapes()
            Dim ws = ActiveWorksheet, s = Scale(), layer = _panel.Layer
            layer.Children.Clear()
            layer.Clip = New RectangleGeometry(New WRect(HeaderWidth, HeaderHeight, Math.Max(0, _panel.ActualWidth - HeaderWidth), Math.Max(0, _panel.ActualHeight - HeaderHeight)))
            For Each sh In ws.ShapeList.Where(Function(x) x.Visible)
                Dim w = Math.Max(1, sh.Width * s), h = Math.Max(1, sh.Height * s)
                Dim ts = sh.TextStyle
                Dim text As New TextBlock With {.Text = sh.TextFrame.Characters.Text, .TextWrapping = TextWrapping.Wrap, .FontFamily = New FontFamily(ts.FontName), .FontSize = Math.Max(1, ts.FontSize * s),
                    .Foreground = BrushOf(ts.FontColor), .FontWeight = If(ts.Bold, FontWeights.Bold, FontWeights.Normal), .FontStyle = If(ts.Italic, FontStyles.Italic, FontStyles.Normal),
                    .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Center, .TextAlignment = TextAlignment.Center}
                Dim b As New Border With {.Tag = sh, .Width = w, .Height = h, .Background = Brushes.Transparent, .Child = text}
                Select Case sh.Type
                    Case ShapeType.Picture
                        b.Child = New Image With {.Source = Picture(sh.PictureData), .Stretch = Stretch.Fill}
                    Case ShapeType.Line
                        b.Child = New System.Windows.Shapes.Line With {.X1 = 0, .Y1 = 0, .X2 = w, .Y2 = h, .Stroke = Brushes.Black, .StrokeThickness = 1}
                    Case ShapeType.FormControl
                        Select Case sh.FormControlType
                            Case FormControlType.Button
                                b.Background = Brushes.Gainsboro : b.BorderBrush = Brushes.Gray : b.BorderThickness = New Thickness(1) : b.CornerRadius = New CornerRadius(2)
                            Case FormControlType.CheckBox
                                text.Text = If(sh.ControlFormat.Value = 1, ChrW(&H2611), ChrW(&H2610)) & " " & text.Text
                                text.HorizontalAlignment = HorizontalAlignment.Left
                            Case FormControlType.Label
                                text.HorizontalAlignment = HorizontalAlignment.Left
                            Case Else
                                b.Background = Brushes.White : b.BorderBrush = Brushes.Gray : b.BorderThickness = New Thickness(1)
                                text.VerticalAlignment = VerticalAlignment.Top : text.HorizontalAlignment = HorizontalAlignment.Left
                        End Select
                    Case ShapeType.TextBox
                        b.Background = Brushes.White : b.BorderBrush = Brushes.Black : b.BorderThickness = New Thickness(1)
                        text.VerticalAlignment = VerticalAlignment.Top : text.HorizontalAlignment = HorizontalAlignment.Left : text.TextAlignment = TextAlignment.Left
                    Case Else
                        If sh.Fill.Visible Then b.Background = BrushOf(sh.Fill.ForeColor.RGB.ToArgb())
                        If sh.Line.Visible Then b.BorderBrush = Brushes.Black : b.BorderThickness = New Thickness(1)
                        If sh.AutoShapeType = AutoShapeType.RoundedRectangleShape Then b.CornerRadius = New CornerRadius(Math.Min(w, h) / 6)
                End Select
                If _shapes IsNot Nothing AndAlso _shapes(0) Is sh Then b.BorderBrush = Brushes.DodgerBlue : b.BorderThickness = New Thickness(2)
                Canvas.SetLeft(b, ShapeStart(ColAxis(), sh.Left))
                Canvas.SetTop(b, ShapeStart(RowAxis(), sh.Top))
                layer.Children.Add(b)
            Next
        End Sub

        ''' <summary>An image from a picture's bytes; a blank placeholder when they cannot be read.</summary>
        Private Function Picture(data As Byte()) As ImageSource
            If data Is Nothing Then Return Nothing
            Dim img As ImageSource = Nothing
            If _pictures.TryGetValue(data, img) Then Return img
            Try
                Dim bmp As New BitmapImage
                bmp.BeginInit()
                bmp.CacheOption = BitmapCacheOption.OnLoad
                bmp.StreamSource = New MemoryStream(data)
                bmp.EndInit()
                bmp.Freeze()
                img = bmp
            Catch
            End Try
            _pictures(data) = img
            Return img
        End Function

        ''' <summary>Puts the editor over the active cell (its merged block).</summary>
        Private Sub PlaceEditor()
            If Not _IsEditing OrElse ActiveWorksheet Is Nothing Then Return
            Dim sel = ActiveWorksheet.Selection
            Dim r = Box(If(ActiveWorksheet.MergeAt(sel.R1, sel.C1), New CellRect(sel.R1, sel.C1, sel.R1, sel.C1)))
            Canvas.SetLeft(_editor, r.X - 1)
            Canvas.SetTop(_editor, r.Y - 1)
            _editor.Width = Math.Max(40, r.Width + 2)
            _editor.MinHeight = Math.Max(18, r.Height + 2)
        End Sub

        Private Function BrushOf(argb As Integer) As Brush
            Dim b As Brush = Nothing
            If Not _brushes.TryGetValue(argb, b) Then
                b = New SolidColorBrush(WColor.FromRgb(CByte((argb >> 16) And 255), CByte((argb >> 8) And 255), CByte(argb And 255)))
                b.Freeze()
                _brushes(argb) = b
            End If
            Return b
        End Function

        Private Function PenOf(argb As Integer, width As Double, line As LineStyle) As Pen
            Dim key = argb & "|" & width & "|" & CInt(line)
            Dim p As Pen = Nothing
            If Not _pens.TryGetValue(key, p) Then
                p = New Pen(BrushOf(argb), width)
                Select Case line
                    Case LineStyle.Dash : p.DashStyle = DashStyles.Dash
                    Case LineStyle.Dot : p.DashStyle = DashStyles.Dot
                    Case LineStyle.DashDot : p.DashStyle = DashStyles.DashDot
                    Case LineStyle.DashDotDot : p.DashStyle = DashStyles.DashDotDot
                End Select
                p.Freeze()
                _pens(key) = p
            End If
            Return p
        End Function

        Private Function FaceOf(st As StyleDesc) As Typeface
            Dim key = st.FontName & "|" & st.Bold & "|" & st.Italic
            Dim f As Typeface = Nothing
            If Not _faces.TryGetValue(key, f) Then
                f = New Typeface(New FontFamily(st.FontName), If(st.Italic, FontStyles.Italic, FontStyles.Normal), If(st.Bold, FontWeights.Bold, FontWeights.Normal), FontStretches.Normal)
                _faces(key) = f
            End If
            Return f
        End Function

        Private Function Label(text As String, size As Double, brush As Brush, face As Typeface) As FormattedText
            Return New FormattedText(text, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, face, Math.Max(1, size), brush, VisualTreeHelper.GetDpi(_panel).PixelsPerDip)
        End Function

        ''' <summary>Draws the sheet: cells part by part (frozen ones over the others), the selection, the headings.</summary>
        Friend Sub Draw(dc As DrawingContext, size As Size)
            Dim ws = ActiveWorksheet
            If ws Is Nothing OrElse size.Width <= HeaderWidth OrElse size.Height <= HeaderHeight Then Return
            Try
                DrawSheet(dc, ws, size)
            Catch
                ' What could not be drawn stays blank: drawing never stops the program.
            End Try
        End Sub

        Private Sub DrawSheet(dc As DrawingContext, ws As IWorksheet, size As Size)
            Dim rows = ShownRows(size.Height), cols = ShownCols(size.Width), fr = ws.Freeze.Rows, fc = ws.Freeze.Cols, split = FrozenEdge()
            For Each frozenRows In {False, True}
                For Each frozenCols In {False, True}
                    Dim rs = rows.Where(Function(r) (r < fr) = frozenRows).ToList(), cs = cols.Where(Function(c) (c < fc) = frozenCols).ToList()
                    If rs.Count = 0 OrElse cs.Count = 0 Then Continue For
                    Dim x = If(frozenCols, HeaderWidth, split.X), y = If(frozenRows, HeaderHeight, split.Y)
                    dc.PushClip(New RectangleGeometry(New WRect(x, y, Math.Max(0, If(frozenCols, split.X, size.Width) - x), Math.Max(0, If(frozenRows, split.Y, size.Height) - y))))
                    DrawCells(dc, ws, rs, cs)
                    dc.Pop()
                Next
            Next
            dc.PushClip(New RectangleGeometry(New WRect(HeaderWidth, HeaderHeight, size.Width - HeaderWidth, size.Height - HeaderHeight)))
            DrawSelection(dc, ws, size)
            dc.Pop()
            If ws.WindowInfo.DisplayHeadings Then DrawHeadings(dc, ws, rows, cols, size)
        End Sub

        Private Sub DrawCells(dc As DrawingContext, ws As IWorksheet, rs As List(Of Integer), cs As List(Of Integer))
            Dim s = Scale()
            Dim area As New CellRect(rs.Min(), cs.Min(), rs.Max(), cs.Max())
            Dim merges = ws.Merges.Where(Function(m) area.Intersect(m).HasValue).ToList()
            Dim merged = Function(r As Integer, c As Integer) merges.Any(Function(m) m.Contains(r, c))
            Dim grid = If(ws.WindowInfo.DisplayGridlines, PenOf(&HFFD8D8D8, 1, LineStyle.Continuous), New Pen(Brushes.Transparent, 1))
            Dim xs = cs.ToDictionary(Function(c) c, Function(c) XOf(c)), ys = rs.ToDictionary(Function(r) r, Function(r) YOf(r))
            ' Fill and grid lines of the cells outside merged blocks, then of the merged blocks.
            For Each r In rs
                Dim h = ws.RowPoints(r) * s
                If h <= 0 Then Continue For
                For Each c In cs
                    Dim w = ws.ColPoints(c) * s
                    If w <= 0 OrElse merged(r, c) Then Continue For
                    Dim st = ws.StyleAt(r, c)
                    If st.Pattern <> 0 Then dc.DrawRectangle(BrushOf(st.FillColor), Nothing, New WRect(xs(c), ys(r), w, h))
                    dc.DrawLine(grid, New Point(xs(c) + w - 0.5, ys(r)), New Point(xs(c) + w - 0.5, ys(r) + h))
                    dc.DrawLine(grid, New Point(xs(c), ys(r) + h - 0.5), New Point(xs(c) + w, ys(r) + h - 0.5))
                Next
            Next
            For Each m In merges
                Dim b = Box(m), st = ws.StyleAt(m.R1, m.C1)
                dc.DrawRectangle(If(st.Pattern <> 0, BrushOf(st.FillColor), Brushes.White), Nothing, b)
                dc.DrawLine(grid, New Point(b.Right - 0.5, b.Top), New Point(b.Right - 0.5, b.Bottom))
                dc.DrawLine(grid, New Point(b.Left, b.Bottom - 0.5), New Point(b.Right, b.Bottom - 0.5))
            Next
            ' Borders.
            For Each r In rs
                Dim h = ws.RowPoints(r) * s
                If h <= 0 Then Continue For
                For Each c In cs
                    Dim w = ws.ColPoints(c) * s
                    If w <= 0 Then Continue For
                    Dim st = ws.StyleAt(r, c)
                    Dim x = xs(c), y = ys(r)
                    Dim ends = {(New Point(x, y), New Point(x, y + h)), (New Point(x, y), New Point(x + w, y)), (New Point(x + w, y), New Point(x + w, y + h)),
                                (New Point(x, y + h), New Point(x + w, y + h)), (New Point(x, y), New Point(x + w, y + h)), (New Point(x, y + h), New Point(x + w, y))}
                    For i = 0 To 5
                        If st.BorderLines(i) = LineStyle.None Then Continue For
                        Dim width = If(st.BorderLines(i) = LineStyle.Double, 3.0, Math.Max(0.5, CInt(st.BorderWeights(i))))
                        dc.DrawLine(PenOf(st.BorderColors(i), width, st.BorderLines(i)), ends(i).Item1, ends(i).Item2)
                    Next
                Next
            Next
            ' Text: each cell on its own (left-aligned text runs on over empty cells to its right), merged blocks as one cell.
            For Each r In rs
                Dim h = ws.RowPoints(r) * s
                If h <= 0 Then Continue For
                For i = 0 To cs.Count - 1
                    Dim c = cs(i), w = ws.ColPoints(c) * s
                    If w <= 0 OrElse ws.GetCell(r, c) Is Nothing OrElse merged(r, c) Then Continue For
                    Dim st = ws.StyleAt(r, c)
                    Dim cell = New IRange(ws, New CellRect(r, c, r, c))
                    Dim text = cell.Text, kind = cell.ValueType
                    If text = "" OrElse HiddenZero(ws, cell) Then Continue For
                    Dim reach = w
                    If Not st.Wrap AndAlso (st.HAlign = 1 OrElse (st.HAlign = 0 AndAlso kind = SpreadsheetGear.ValueType.Text)) Then
                        For j = i + 1 To cs.Count - 1
                            Dim n = ws.GetCell(r, cs(j))
                            If (n IsNot Nothing AndAlso (n.Value IsNot Nothing OrElse n.Formula IsNot Nothing)) OrElse merged(r, cs(j)) Then Exit For
                            reach += ws.ColPoints(cs(j)) * s
                        Next
                    End If
                    DrawText(dc, text, kind, st, New WRect(xs(c), ys(r), reach, h))
                Next
            Next
            For Each m In merges
                Dim cell = New IRange(ws, New CellRect(m.R1, m.C1, m.R1, m.C1))
                Dim text = cell.Text
                If text <> "" AndAlso Not HiddenZero(ws, cell) Then DrawText(dc, text, cell.ValueType, ws.StyleAt(m.R1, m.C1), Box(m))
            Next
        End Sub

        ''' <summary>A zero the sheet's window hides (its zero values switched off).</summary>
        Private Shared Function HiddenZero(ws As IWorksheet, cell As IRange) As Boolean
            Return Not ws.WindowInfo.DisplayZeros AndAlso cell.ValueType = SpreadsheetGear.ValueType.Number AndAlso CDbl(cell.Value) = 0
        End Function

        Private Sub DrawText(dc As DrawingContext, text As String, kind As SpreadsheetGear.ValueType, st As StyleDesc, box As WRect)
            Dim ft = Label(text, st.FontSize * Scale(), BrushOf(st.FontColor), FaceOf(st))
            Dim decorations As New TextDecorationCollection
            If st.Underline <> 0 Then decorations.Add(TextDecorations.Underline)
            If st.Strike Then decorations.Add(TextDecorations.Strikethrough)
            If decorations.Count > 0 Then ft.SetTextDecorations(decorations)
            ' General alignment: numbers right, logical values and errors centred, text left.
            Dim align = If(st.HAlign = 0, If(kind = SpreadsheetGear.ValueType.Number, 3, If(kind = SpreadsheetGear.ValueType.Text, 1, 2)), If(st.HAlign = 6, 2, st.HAlign))
            Dim x As Double
            If st.Wrap Then
                ft.MaxTextWidth = Math.Max(1, box.Width - 4)
                ft.TextAlignment = If(align = 2, TextAlignment.Center, If(align = 3, TextAlignment.Right, TextAlignment.Left))
                x = box.X + 2
            Else
                x = If(align = 2, box.X + (box.Width - ft.Width) / 2, If(align = 3, box.Right - 2 - ft.Width, box.X + 2))
            End If
            Dim y = If(st.VAlign = 0, box.Y + 1, If(st.VAlign = 1, box.Y + (box.Height - ft.Height) / 2, box.Bottom - 1 - ft.Height))
            dc.PushClip(New RectangleGeometry(box))
            dc.DrawText(ft, New Point(x, y))
            dc.Pop()
        End Sub

        ''' <summary>The selection shaded, its active cell left clear, with a frame around it.</summary>
        Private Sub DrawSelection(dc As DrawingContext, ws As IWorksheet, size As Size)
            Dim sel = ws.Selection
            Dim clamp = Function(b As WRect) New WRect(New Point(Math.Max(b.Left, -10), Math.Max(b.Top, -10)), New Point(Math.Min(b.Right, size.Width + 10), Math.Min(b.Bottom, size.Height + 10)))
            Dim all = clamp(Box(sel))
            Dim active = clamp(Box(If(ws.MergeAt(sel.R1, sel.C1), New CellRect(sel.R1, sel.C1, sel.R1, sel.C1))))
            Dim shade As New SolidColorBrush(WColor.FromArgb(40, 0, 90, 200))
            dc.DrawGeometry(shade, Nothing, New CombinedGeometry(GeometryCombineMode.Exclude, New RectangleGeometry(all), New RectangleGeometry(active)))
            dc.DrawRectangle(Nothing, New Pen(If(SelectionColor.HasValue, New SolidColorBrush(SelectionColor.Value), Brushes.DarkGreen), 2), all)
        End Sub

        Private Sub DrawHeadings(dc As DrawingContext, ws As IWorksheet, rows As List(Of Integer), cols As List(Of Integer), size As Size)
            Dim s = Scale(), sel = ws.Selection, split = FrozenEdge()
            Dim face As New Typeface("Segoe UI")
            Dim back = Brushes.WhiteSmoke, lit = BrushOf(&HFFD3E3D3), line = PenOf(&HFFBBBBBB, 1, LineStyle.Continuous)
            dc.DrawRectangle(back, Nothing, New WRect(0, 0, size.Width, HeaderHeight))
            dc.DrawRectangle(back, Nothing, New WRect(0, 0, HeaderWidth, size.Height))
            For Each c In cols
                Dim w = ws.ColPoints(c) * s, x = XOf(c)
                If w <= 0 Then Continue For
                Dim cell As New WRect(x, 0, w, HeaderHeight)
                dc.PushClip(New RectangleGeometry(New WRect(If(c < ws.Freeze.Cols, HeaderWidth, split.X), 0, size.Width, HeaderHeight)))
                If c >= sel.C1 AndAlso c <= sel.C2 Then dc.DrawRectangle(lit, Nothing, cell)
                dc.DrawLine(line, New Point(x + w - 0.5, 0), New Point(x + w - 0.5, HeaderHeight))
                Dim ft = Label(A1.ColName(c), 11, Brushes.DimGray, face)
                dc.DrawText(ft, New Point(x + (w - ft.Width) / 2, (HeaderHeight - ft.Height) / 2))
                dc.Pop()
            Next
            For Each r In rows
                Dim h = ws.RowPoints(r) * s, y = YOf(r)
                If h <= 0 Then Continue For
                Dim cell As New WRect(0, y, HeaderWidth, h)
                dc.PushClip(New RectangleGeometry(New WRect(0, If(r < ws.Freeze.Rows, HeaderHeight, split.Y), HeaderWidth, size.Height)))
                If r >= sel.R1 AndAlso r <= sel.R2 Then dc.DrawRectangle(lit, Nothing, cell)
                dc.DrawLine(line, New Point(0, y + h - 0.5), New Point(HeaderWidth, y + h - 0.5))
                Dim ft = Label((r + 1).ToString(), 11, Brushes.DimGray, face)
                dc.DrawText(ft, New Point((HeaderWidth - ft.Width) / 2, y + (h - ft.Height) / 2))
                dc.Pop()
            Next
            dc.DrawLine(line, New Point(0, HeaderHeight - 0.5), New Point(size.Width, HeaderHeight - 0.5))
            dc.DrawLine(line, New Point(HeaderWidth - 0.5, 0), New Point(HeaderWidth - 0.5, size.Height))
            If ws.Freeze.Rows > 0 Then dc.DrawLine(PenOf(&HFF808080, 1, LineStyle.Continuous), New Point(0, split.Y - 0.5), New Point(size.Width, split.Y - 0.5))
            If ws.Freeze.Cols > 0 Then dc.DrawLine(PenOf(&HFF808080, 1, LineStyle.Continuous), New Point(split.X - 0.5, 0), New Point(split.X - 0.5, size.Height))
        End Sub
#End Region

#Region "Printing"
        Public Sub Print(showPrintDialog As Boolean)
            Print(PrintWhat.Sheet, showPrintDialog)
        End Sub
        ''' <summary>Sends the view's drawing of the print area to the printer as it is: there is no page layout.</summary>
        Public Sub Print(printWhat As PrintWhat, showPrintDialog As Boolean)
            Dim dialog As New PrintDialog
            If showPrintDialog AndAlso dialog.ShowDialog() <> True Then Return
            dialog.PrintVisual(PrintDrawing(), ActiveWorksheet.Name)
        End Sub
        Public Sub PrintPreview()
            PrintPreview(PrintWhat.Sheet)
        End Sub
        ''' <summary>Shows the drawing that Print sends, in a plain window.</summary>
        Public Sub PrintPreview(printWhat As PrintWhat)
            Dim page As New Image With {.Source = New DrawingImage(PrintDrawing().Drawing), .Stretch = Stretch.None, .Margin = New Thickness(20)}
            Dim w As New Window With {.Title = ActiveWorksheet.Name, .Owner = Window.GetWindow(Me), .Content = New ScrollViewer With {.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, .Content = page}}
            w.ShowDialog()
        End Sub
        ''' <summary>The cells of the sheet's print area within the used range (its first block; else the used range) as the view draws
        ''' them, with the pictures to print at their places over them, from the area's top-left corner.</summary>
        Private Function PrintDrawing() As DrawingVisual
            Dim ws = ActiveWorksheet, keep = Scroll, s = Scale()
            Dim area = If(ws.Cells(ws.PageSetup.PrintArea)?.Intersect(ws.UsedRange), ws.UsedRange).FirstArea
            Dim v As New DrawingVisual
            _scroll(ws) = (0, 0)
            Using dc = v.RenderOpen()
                Dim b = Box(area)
                dc.PushTransform(New TranslateTransform(-b.X, -b.Y))
                dc.PushClip(New RectangleGeometry(b))
                DrawCells(dc, ws, Enumerable.Range(area.R1, area.Rows).ToList(), Enumerable.Range(area.C1, area.Cols).ToList())
                For Each sh In ws.ShapeList.Where(Function(x) x.Visible AndAlso x.PrintObject AndAlso x.Type = ShapeType.Picture)
                    Dim img = Picture(sh.PictureData)
                    If img IsNot Nothing Then dc.DrawImage(img, New WRect(ShapeStart(ColAxis(), sh.Left), ShapeStart(RowAxis(), sh.Top), Math.Max(1, sh.Width * s), Math.Max(1, sh.Height * s)))
                Next
            End Using
            _scroll(ws) = keep
            Return v
        End Function
#End Region
    End Class

    ''' <summary>The cell area of a WorkbookView: draws the sheet and holds the shapes' layer and the cell editor.</summary>
    Friend NotInheritable Class SheetPanel
        Inherits Canvas
        Private ReadOnly _view As WorkbookView
        Friend ReadOnly Layer As New Canvas
        Public Sub New(view As WorkbookView)
            _view = view
            Background = Brushes.White
            ClipToBounds = True
            Children.Add(Layer)
        End Sub
        Protected Overrides Sub OnRender(dc As DrawingContext)
            MyBase.OnRender(dc)
            _view.Draw(dc, RenderSize)
        End Sub
    End Class

    ''' <summary>The tab of one sheet: a click makes it the active sheet.</summary>
    Friend NotInheritable Class SheetTab
        Inherits Border
        Public Sub New(name As String, active As Boolean)
            BorderBrush = Brushes.Gray
            BorderThickness = New Thickness(0, 0, 1, 1)
            Child = New TextBlock With {.Text = name, .Padding = New Thickness(10, 2, 10, 2), .Background = If(active, Brushes.White, Brushes.Gainsboro), .FontWeight = If(active, FontWeights.Bold, FontWeights.Normal)}
        End Sub
    End Class

    ''' <summary>
    ''' The formula bar of a WorkbookView: the selection's address (Enter there selects the address or name typed) and the active
    ''' cell's entry, which can be typed here. It serves the first WorkbookView found among its own or its parents' children.
    ''' </summary>
    Public Class FormulaBar
        Inherits ContentControl
        Private _view As WorkbookView
        Private ReadOnly _name As New TextBox With {.Width = 90, .VerticalContentAlignment = VerticalAlignment.Center}
        Private ReadOnly _box As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center, .Margin = New Thickness(4, 0, 0, 0)}
        Private _showing As Boolean

        Public Sub New()
            Dim bar As New DockPanel
            DockPanel.SetDock(_name, Dock.Left)
            bar.Children.Add(_name)
            bar.Children.Add(_box)
            Content = bar
            AddHandler Loaded, AddressOf FindView
            AddHandler _box.TextChanged, AddressOf Typed
            AddHandler _box.PreviewKeyDown, AddressOf BoxKey
            AddHandler _box.LostKeyboardFocus, AddressOf BoxLeft
            AddHandler _name.PreviewKeyDown, AddressOf NameKey
        End Sub

        Private Sub FindView(sender As Object, e As RoutedEventArgs)
            Dim p As DependencyObject = Me
            Do While _view Is Nothing AndAlso p IsNot Nothing
                p = If(LogicalTreeHelper.GetParent(p), VisualTreeHelper.GetParent(p))
                If p IsNot Nothing Then _view = LogicalTreeHelper.GetChildren(p).OfType(Of WorkbookView)().FirstOrDefault()
            Loop
            If _view Is Nothing Then Return
            AddHandler _view.Refreshed, AddressOf Show
            Show(Nothing, Nothing)
        End Sub

        ''' <summary>Shows the selection's address (or name) and the entry, unless the entry is being typed here.</summary>
        Private Sub Show(sender As Object, e As EventArgs)
            Dim ws = _view.ActiveWorksheet
            If ws Is Nothing Then Return
            _showing = True
            Dim sel = ws.WindowInfo.RangeSelection
            If Not _name.IsKeyboardFocusWithin Then _name.Text = If(sel.Name, If(sel.MergeCells AndAlso sel.MergeArea.Address = sel.Address, sel(0, 0).Address, sel.Address).Replace("$", ""))
            If Not _box.IsKeyboardFocusWithin OrElse Not _view.IsEditing Then _box.Text = _view.EntryShown
            _showing = False
        End Sub

        ''' <summary>Typing here edits the active cell (a protected cell refuses and the bar shows the cell again).</summary>
        Private Sub Typed(sender As Object, e As TextChangedEventArgs)
            If _showing OrElse _view Is Nothing OrElse Not _box.IsKeyboardFocusWithin Then Return
            If Not _view.IsEditing AndAlso Not _view.StartEdit(_box.Text, False) Then
                Show(Nothing, Nothing)
                Return
            End If
            _view.EditText = _box.Text
        End Sub

        Private Sub BoxKey(sender As Object, e As KeyEventArgs)
            If _view Is Nothing OrElse Not _view.IsEditing Then Return
            If e.Key = Key.Enter Then
                If _view.FinishEdit() Then _view.Focus()
                e.Handled = True
            ElseIf e.Key = Key.Escape Then
                _view.StopEditing()
                _view.Focus()
                e.Handled = True
            End If
        End Sub

        Private Sub BoxLeft(sender As Object, e As KeyboardFocusChangedEventArgs)
            Dim target = TryCast(e.NewFocus, DependencyObject)
            If _view Is Nothing OrElse Not _view.IsEditing OrElse target Is Nothing OrElse WorkbookView.Within(target, Function(d) d Is _view) Then Return
            _view.EndEdit()
        End Sub

        Private Sub NameKey(sender As Object, e As KeyEventArgs)
            If e.Key <> Key.Enter OrElse _view Is Nothing OrElse _view.ActiveWorksheet Is Nothing Then Return
            e.Handled = True
            Dim target = _view.ActiveWorksheet.Range(_name.Text.Trim())
            If target IsNot Nothing AndAlso (Not _view.IsEditing OrElse _view.FinishEdit()) Then target.Select()
            _view.Focus()
        End Sub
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
