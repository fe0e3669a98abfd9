' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Core): workbook sets, workbooks, sheets, names, styles and page setup, kept as data.
' The program's interfaces (IWorkbook, IWorksheet, ...) are classes here: the program only uses them, never implements them.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading

<Assembly: InternalsVisibleTo("SpreadsheetGear2017.Windows.WPF")>

Namespace SpreadsheetGear
    Public NotInheritable Class Factory
        Private Sub New()
        End Sub
        Public Shared Function GetWorkbookSet(culture As CultureInfo) As IWorkbookSet
            Return New IWorkbookSet(culture)
        End Function
    End Class

    ''' <summary>Workbooks that share one lock and one calculation.</summary>
    Public Class IWorkbookSet
        Private ReadOnly _lock As New Object
        Friend ReadOnly Culture As CultureInfo
        ''' <summary>Raised after Calculate or CalculateFull.</summary>
        Friend Event Calculated As EventHandler
        Friend Sub New(culture As CultureInfo)
            Me.Culture = If(culture, CultureInfo.CurrentCulture)
            Workbooks = New IWorkbooks(Me)
        End Sub
        Public ReadOnly Property Workbooks As IWorkbooks
        Public Property Calculation As Calculation
        Public ReadOnly Property HasLock As Boolean
            Get
                Return Monitor.IsEntered(_lock)
            End Get
        End Property
        Public Sub GetLock()
            Monitor.Enter(_lock)
        End Sub
        Public Sub ReleaseLock()
            If Monitor.IsEntered(_lock) Then Monitor.Exit(_lock)
        End Sub
        ''' <summary>Recalculates the workbooks changed since their last calculation.</summary>
        Public Sub Calculate()
            For Each wb In Workbooks.List.ToArray()
                If wb.Dirty Then wb.Recalc()
            Next
            RaiseEvent Calculated(Me, EventArgs.Empty)
        End Sub
        Public Sub CalculateFull()
            For Each wb In Workbooks.List.ToArray()
                wb.Recalc()
            Next
            RaiseEvent Calculated(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class IWorkbooks
        Private ReadOnly _set As IWorkbookSet
        Friend ReadOnly List As New List(Of IWorkbook)
        Friend Sub New(s As IWorkbookSet)
            _set = s
        End Sub
        ''' <summary>A new workbook with one empty sheet, "Sheet1".</summary>
        Public Function Add() As IWorkbook
            Dim wb As New IWorkbook(_set)
            wb.Worksheets.Add()
            List.Add(wb)
            Return wb
        End Function
        ''' <summary>Reads .xls or .xlsx/.xlsm bytes (through NPOI).</summary>
        Public Function OpenFromMemory(bytes As Byte()) As IWorkbook
            Dim wb As New IWorkbook(_set)
            NpoiIO.Load(wb, bytes)
            List.Add(wb)
            Return wb
        End Function
    End Class

    Public Class IWorkbook
        Friend ReadOnly SheetList As New List(Of IWorksheet)
        Friend ReadOnly NameList As New List(Of IName)
        Friend DefaultStyle As New StyleDesc
        Friend Dirty As Boolean
        Friend ActiveIndex As Integer
        ''' <summary>Counts the changes, so that a view can tell when to draw the workbook again.</summary>
        Friend Version As Integer
        ''' <summary>Raised before another sheet becomes active.</summary>
        Friend Event ActiveSheetChanging(sheet As ISheet)
        ''' <summary>Raised after a range was selected.</summary>
        Friend Event SelectionChanged(range As IRange)

        Friend Sub New(s As IWorkbookSet)
            WorkbookSet = s
            Worksheets = New IWorksheets(Me)
            Sheets = New ISheets(Me)
            Names = New INames(Me)
            Styles = New IStyles(Me)
            WindowInfo = New IWorkbookWindowInfo
        End Sub
        Public ReadOnly Property WorkbookSet As IWorkbookSet
        Public ReadOnly Property Worksheets As IWorksheets
        Public ReadOnly Property Sheets As ISheets
        Public ReadOnly Property Names As INames
        Public ReadOnly Property Styles As IStyles
        Public ReadOnly Property WindowInfo As IWorkbookWindowInfo
        Public ReadOnly Property IsModified As Boolean

        Public ReadOnly Property ActiveWorksheet As IWorksheet
            Get
                If SheetList.Count = 0 Then Return Nothing
                Return SheetList(Math.Min(ActiveIndex, SheetList.Count - 1))
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As ISheet
            Get
                Return ActiveWorksheet
            End Get
        End Property

        Public Function NumberToDateTime(number As Double) As DateTime
            Return DateTime.FromOADate(number)
        End Function

        ''' <summary>Takes the workbook out of its workbook set.</summary>
        Public Sub Close()
            WorkbookSet.Workbooks.List.Remove(Me)
        End Sub
        Public Function SaveToMemory(fileFormat As FileFormat) As Byte()
            Return NpoiIO.Save(Me, fileFormat)
        End Function
        ''' <summary>A file that opens with the password only; an empty password saves as the one-argument form.</summary>
        Public Function SaveToMemory(fileFormat As FileFormat, password As String) As Byte()
            Return NpoiIO.Save(Me, fileFormat, password)
        End Function

        ''' <summary>NPOI's copy of the workbook that the evaluator works on, kept between calculations.</summary>
        Friend Calc As Object
        ''' <summary>A change of structure (sheets, names, rows, copies): the next calculation starts afresh.</summary>
        Friend Sub Changed()
            Version += 1
            Dirty = True
            _IsModified = True
            Calc = Nothing
        End Sub
        ''' <summary>A change of one cell's content.</summary>
        Friend Sub CellChanged(ws As IWorksheet, r As Integer, c As Integer)
            Version += 1
            Dirty = True
            _IsModified = True
            NpoiIO.SyncCell(Me, ws, r, c)
        End Sub
        ''' <summary>A change of formats, sizes or shapes, which leaves values alone.</summary>
        Friend Sub Touched()
            Version += 1
            _IsModified = True
        End Sub
        Friend Sub Saved()
            _IsModified = False
        End Sub

        ''' <summary>Recalculates when values are read while calculation is automatic.</summary>
        Friend Sub EnsureCalculated()
            If Dirty AndAlso WorkbookSet.Calculation = Calculation.Automatic Then Recalc()
        End Sub
        Friend Sub Recalc()
            Dirty = False
            NpoiIO.Calculate(Me)
        End Sub

        Friend Sub Activate(sheet As ISheet)
            Dim i = SheetList.IndexOf(TryCast(sheet, IWorksheet))
            If i < 0 OrElse i = ActiveIndex Then Return
            RaiseEvent ActiveSheetChanging(sheet)
            ActiveIndex = i
        End Sub
        Friend Sub OnSelect(range As IRange)
            RaiseEvent SelectionChanged(range)
        End Sub

        Friend Function FindSheet(name As String) As IWorksheet
            Return SheetList.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Friend Function FindName(name As String) As IName
            Return NameList.FirstOrDefault(Function(n) String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Applies a rewrite to every formula and every name of the workbook; the function gets the formula and the sheet it stands on (Nothing for names).</summary>
        Friend Sub RewriteFormulas(fn As Func(Of String, IWorksheet, String))
            For Each ws In SheetList
                For Each c In ws.CellMap.Values
                    If c.Formula IsNot Nothing Then c.Formula = fn(c.Formula, ws)
                Next
            Next
            For Each n In NameList
                n.SetRefersTo("=" & fn(n.RefersTo.Substring(1), Nothing))
            Next
            Changed()
        End Sub

        ''' <summary>Moves a sheet to the place before the sheet now at index before.</summary>
        Friend Sub MoveSheet(ws As IWorksheet, before As Integer)
            Dim active = ActiveWorksheet, i = SheetList.IndexOf(ws)
            SheetList.RemoveAt(i)
            SheetList.Insert(If(before > i, before - 1, before), ws)
            ActiveIndex = SheetList.IndexOf(active)
            Changed()
        End Sub

        Friend Sub RemoveSheet(ws As IWorksheet)
            Dim i = SheetList.IndexOf(ws)
            If i < 0 Then Return
            SheetList.RemoveAt(i)
            If ActiveIndex >= SheetList.Count Then ActiveIndex = Math.Max(0, SheetList.Count - 1) Else If i < ActiveIndex Then ActiveIndex -= 1
            Changed()
        End Sub
    End Class

    Public Class IWorksheets
        Implements IEnumerable
        Private ReadOnly _wb As IWorkbook
        Friend Sub New(wb As IWorkbook)
            _wb = wb
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _wb.SheetList.Count
            End Get
        End Property
        ''' <summary>Nothing when there is no such sheet.</summary>
        Default Public ReadOnly Property Item(index As Integer) As IWorksheet
            Get
                If index < 0 OrElse index >= _wb.SheetList.Count Then Return Nothing
                Return _wb.SheetList(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As IWorksheet
            Get
                Return _wb.FindSheet(name)
            End Get
        End Property
        ''' <summary>Adds an empty sheet after the last one.</summary>
        Public Function Add() As IWorksheet
            Dim n = _wb.SheetList.Count + 1
            Do While _wb.FindSheet("Sheet" & n) IsNot Nothing
                n += 1
            Loop
            Dim ws As New IWorksheet(_wb, "Sheet" & n)
            _wb.SheetList.Add(ws)
            _wb.Changed()
            Return ws
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _wb.SheetList.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class ISheets
        Private ReadOnly _wb As IWorkbook
        Friend Sub New(wb As IWorkbook)
            _wb = wb
        End Sub
        Default Public ReadOnly Property Item(index As Integer) As ISheet
            Get
                Return _wb.Worksheets(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As ISheet
            Get
                Return _wb.FindSheet(name)
            End Get
        End Property
    End Class

    Public Class ISheet
        Friend ReadOnly Book As IWorkbook
        Private _name As String
        Friend Sub New(wb As IWorkbook, name As String)
            Book = wb : _name = name
        End Sub
        Public ReadOnly Property Workbook As IWorkbook
            Get
                Return Book
            End Get
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return Book.SheetList.IndexOf(TryCast(Me, IWorksheet))
            End Get
        End Property
        ''' <summary>Renaming rewrites the references to the sheet in formulas and names.</summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If value = _name Then Return
                Dim other = Book.FindSheet(value)
                If other IsNot Nothing AndAlso other IsNot Me Then Throw New ArgumentException("A sheet named '" & value & "' already exists.")
                Dim old = _name
                _name = value
                Book.RewriteFormulas(Function(f, ws) A1.MapRefs(f, Function(t)
                                                                        If t.Sheet Is Nothing OrElse Not String.Equals(t.Sheet, old, StringComparison.OrdinalIgnoreCase) Then Return Nothing
                                                                        t.Sheet = value
                                                                        Return t.ToString()
                                                                    End Function))
            End Set
        End Property
        Public Property Visible As SheetVisibility
        ''' <summary>Makes this the active sheet.</summary>
        Public Sub [Select]()
            Book.Activate(Me)
        End Sub
        Public Sub Delete()
            Book.RemoveSheet(TryCast(Me, IWorksheet))
        End Sub
        ''' <summary>Puts this sheet just before (or after) the given one; the active sheet stays active.</summary>
        Public Sub MoveBefore(sheet As ISheet)
            Book.MoveSheet(TryCast(Me, IWorksheet), sheet.Index)
        End Sub
        Public Sub MoveAfter(sheet As ISheet)
            Book.MoveSheet(TryCast(Me, IWorksheet), sheet.Index + 1)
        End Sub
    End Class

    Public Class IWorksheetWindowInfo
        Private ReadOnly _ws As IWorksheet
        Friend Sub New(ws As IWorksheet)
            _ws = ws
        End Sub
        Public ReadOnly Property RangeSelection As IRange
            Get
                Return New IRange(_ws, _ws.Selection)
            End Get
        End Property
        ''' <summary>The distance in points from the left edge of the sheet to the column.</summary>
        Public Function ColumnToPoints(column As Double) As Double
            Return _ws.ColsPoints(0, CInt(Math.Floor(column)) - 1)
        End Function
        Public Function RowToPoints(row As Double) As Double
            Return _ws.RowsPoints(0, CInt(Math.Floor(row)) - 1)
        End Function
        ''' <summary>Rows above and columns left of the frozen panes.</summary>
        Public Property SplitRows As Integer
            Get
                Return _ws.Freeze.Rows
            End Get
            Set(value As Integer)
                _ws.Freeze = (value, _ws.Freeze.Cols) : _ws.Book.Touched()
            End Set
        End Property
        Public Property SplitColumns As Integer
            Get
                Return _ws.Freeze.Cols
            End Get
            Set(value As Integer)
                _ws.Freeze = (_ws.Freeze.Rows, value) : _ws.Book.Touched()
            End Set
        End Property
        ''' <summary>Whether panes are frozen; False removes the split.</summary>
        Public Property FreezePanes As Boolean
            Get
                Return _ws.Freeze.Rows > 0 OrElse _ws.Freeze.Cols > 0
            End Get
            Set(value As Boolean)
                If Not value Then _ws.Freeze = (0, 0) : _ws.Book.Touched()
            End Set
        End Property
        ''' <summary>Zoom in percent; kept for the view only.</summary>
        Public Property Zoom As Integer = 100
        ''' <summary>What the sheet's window shows; kept in the file (NPOI) for the view and for other programs.</summary>
        Public Property DisplayGridlines As Boolean = True
        Public Property DisplayHeadings As Boolean = True
        Public Property DisplayZeros As Boolean = True
        ''' <summary>The outline (grouping) symbols.</summary>
        Public Property DisplayOutline As Boolean = True
    End Class

    Public Class IWorkbookWindowInfo
        Public Property DisplayWorkbookTabs As Boolean = True
        Public Property DisplayHorizontalScrollBar As Boolean = True
        Public Property DisplayVerticalScrollBar As Boolean = True
    End Class

    Public Class INames
        Implements IEnumerable
        Private ReadOnly _wb As IWorkbook
        Friend Sub New(wb As IWorkbook)
            _wb = wb
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _wb.NameList.Count
            End Get
        End Property
        ''' <summary>Nothing when there is no such name.</summary>
        Default Public ReadOnly Property Item(index As Integer) As IName
            Get
                If index < 0 OrElse index >= _wb.NameList.Count Then Return Nothing
                Return _wb.NameList(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As IName
            Get
                Return _wb.FindName(name)
            End Get
        End Property
        ''' <summary>Adds the name, or points an existing one at the new reference.</summary>
        Public Function Add(name As String, refersTo As String) As IName
            Dim n = _wb.FindName(name)
            If n Is Nothing Then
                n = New IName(_wb, name)
                _wb.NameList.Add(n)
            End If
            n.SetRefersTo(refersTo)
            _wb.Changed()
            Return n
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _wb.NameList.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class IName
        Private ReadOnly _wb As IWorkbook
        Friend Sub New(wb As IWorkbook, name As String)
            _wb = wb : Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
        ''' <summary>The reference as a formula, e.g. "=Sheet1!$A$1:$B$2".</summary>
        Public ReadOnly Property RefersTo As String
        Friend Sub SetRefersTo(value As String)
            Dim s = If(value, "").Trim()
            _RefersTo = If(s.StartsWith("="), s, "=" & s)
        End Sub
        ''' <summary>The cells the name refers to, or Nothing when it refers to no cells.</summary>
        Public ReadOnly Property RefersToRange As IRange
            Get
                Dim sheet As String = Nothing
                Dim rects = A1.ParseRef(RefersTo, sheet)
                If rects Is Nothing OrElse rects.Count = 0 Then Return Nothing
                Dim ws = If(sheet Is Nothing, _wb.ActiveWorksheet, _wb.FindSheet(sheet))
                If ws Is Nothing Then Return Nothing
                Return New IRange(ws, rects)
            End Get
        End Property
        Public Sub Delete()
            _wb.NameList.Remove(Me)
            _wb.Changed()
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>The workbook's one cell style, "Normal": its font is the font of every cell not formatted otherwise.</summary>
    Public Class IStyles
        Private ReadOnly _normal As IStyle
        Friend Sub New(wb As IWorkbook)
            _normal = New IStyle(wb)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return 1
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As IStyle
            Get
                Return If(index = 0, _normal, Nothing)
            End Get
        End Property
    End Class

    Public Class IStyle
        Friend Sub New(wb As IWorkbook)
            Font = New IFont(Function() wb.DefaultStyle, Sub(change) change(wb.DefaultStyle))
        End Sub
        Public ReadOnly Property Font As IFont
    End Class

    ''' <summary>Page setup kept as data (margins in points) and written to the files.</summary>
    Public Class IPageSetup
        Public Property Orientation As PageOrientation = PageOrientation.Portrait
        Public Property PaperSize As PaperSize = PaperSize.PaperA4
        Public Property PrintArea As String = ""
        Public Property PrintTitleRows As String = ""
        Public Property PrintTitleColumns As String = ""
        Public Property TopMargin As Double = 72
        Public Property BottomMargin As Double = 72
        Public Property LeftMargin As Double = 54
        Public Property RightMargin As Double = 54
        Public Property HeaderMargin As Double = 36
        Public Property FooterMargin As Double = 36
        Public Property CenterHorizontally As Boolean
        Public Property CenterVertically As Boolean
        Public Property BlackAndWhite As Boolean
        Public Property PrintGridlines As Boolean
        Public Property PrintHeadings As Boolean
        Private _zoom As Object = 100, _wide As Object = 1, _tall As Object = 1
        ''' <summary>True when the pages are fitted (FitToPagesWide/Tall) rather than zoomed.</summary>
        Public Property FitToPages As Boolean
        ''' <summary>A percentage, or False when fitting to pages.</summary>
        Public Property Zoom As Object
            Get
                Return If(FitToPages, CObj(False), _zoom)
            End Get
            Set(value As Object)
                If TypeOf value Is Boolean AndAlso Not CBool(value) Then _FitToPages = True Else _zoom = value : _FitToPages = False
            End Set
        End Property
        Public Property FitToPagesWide As Object
            Get
                Return _wide
            End Get
            Set(value As Object)
                _wide = value : _FitToPages = True
            End Set
        End Property
        Public Property FitToPagesTall As Object
            Get
                Return _tall
            End Get
            Set(value As Object)
                _tall = value : _FitToPages = True
            End Set
        End Property
    End Class

    Public Class IAutoFilter
        Private ReadOnly _ws As IWorksheet
        Friend Sub New(ws As IWorksheet)
            _ws = ws
        End Sub
        Public ReadOnly Property Range As IRange
            Get
                Return If(_ws.FilterArea.HasValue, New IRange(_ws, _ws.FilterArea.Value), Nothing)
            End Get
        End Property
        Public ReadOnly Property Filters As IFilters
            Get
                Return New IFilters(If(_ws.FilterArea.HasValue, _ws.FilterArea.Value.Cols, 0))
            End Get
        End Property
        ''' <summary>Shows the rows the filter hid.</summary>
        Public Sub ShowAllData()
            If _ws.FilterArea.HasValue Then _ws.HiddenRows.RemoveWhere(Function(r) r > _ws.FilterArea.Value.R1 AndAlso r <= _ws.FilterArea.Value.R2)
        End Sub
    End Class

    Public Class IFilters
        Friend Sub New(count As Integer)
            Me.Count = count
        End Sub
        Public ReadOnly Property Count As Integer
    End Class
End Namespace
