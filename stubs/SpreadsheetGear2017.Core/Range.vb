' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Core): IRange, a block of cells of one sheet (row and column 0-based), and its formats.
Imports System.Globalization

Namespace SpreadsheetGear
    Public Class IRange
        Implements IEnumerable
        Friend ReadOnly Sheet As IWorksheet
        Friend ReadOnly Areas As List(Of Rect)
        ''' <summary>Blocks larger than this are visited through the cells that exist only.</summary>
        Private Const Dense As Long = 1000000

        Friend Sub New(ws As IWorksheet, r As Rect)
            Sheet = ws : Areas = New List(Of Rect) From {r}
        End Sub
        Friend Sub New(ws As IWorksheet, areas As IEnumerable(Of Rect))
            Sheet = ws : Me.Areas = areas.ToList()
        End Sub
        Friend ReadOnly Property FirstArea As Rect
            Get
                Return Areas(0)
            End Get
        End Property
        Private ReadOnly Property Book As IWorkbook
            Get
                Return Sheet.Book
            End Get
        End Property
        Private ReadOnly Property Culture As CultureInfo
            Get
                Return Book.WorkbookSet.Culture
            End Get
        End Property

#Region "Position"
        Public ReadOnly Property Worksheet As IWorksheet
            Get
                Return Sheet
            End Get
        End Property
        Public ReadOnly Property Row As Integer
            Get
                Return FirstArea.R1
            End Get
        End Property
        Public ReadOnly Property Column As Integer
            Get
                Return FirstArea.C1
            End Get
        End Property
        Public ReadOnly Property RowCount As Integer
            Get
                Return FirstArea.Rows
            End Get
        End Property
        Public ReadOnly Property ColumnCount As Integer
            Get
                Return FirstArea.Cols
            End Get
        End Property
        Public ReadOnly Property CellCount As Integer
            Get
                Return CInt(Math.Min(Areas.Sum(Function(a) CLng(a.Rows) * a.Cols), Integer.MaxValue))
            End Get
        End Property
        ''' <summary>Absolute A1 address, e.g. "$A$1:$B$2"; areas are separated by commas.</summary>
        Public ReadOnly Property Address As String
            Get
                Return String.Join(",", Areas.Select(AddressOf A1.Address))
            End Get
        End Property
        Public ReadOnly Property Cells As IRange
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Rows As IRange
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Columns As IRange
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property EntireRow As IRange
            Get
                Return New IRange(Sheet, Areas.Select(Function(a) New Rect(a.R1, 0, a.R2, A1.MaxCol)))
            End Get
        End Property
        Public ReadOnly Property EntireColumn As IRange
            Get
                Return New IRange(Sheet, Areas.Select(Function(a) New Rect(0, a.C1, A1.MaxRow, a.C2)))
            End Get
        End Property
        Public ReadOnly Property IsEntireRows As Boolean
            Get
                Return FirstArea.EntireRows
            End Get
        End Property
        Public ReadOnly Property IsEntireColumns As Boolean
            Get
                Return FirstArea.EntireCols
            End Get
        End Property
        ''' <summary>The cell at (row, column) counted from the top-left cell of this range.</summary>
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As IRange
            Get
                Return New IRange(Sheet, New Rect(FirstArea.R1 + row, FirstArea.C1 + column, FirstArea.R1 + row, FirstArea.C1 + column))
            End Get
        End Property
        ''' <summary>An A1 address ("B2", "A1:C3", "Sheet2!A1", "3:5") or a defined name; Nothing when it names no cells.</summary>
        Default Public ReadOnly Property Item(address As String) As IRange
            Get
                If address Is Nothing Then Return Nothing
                Dim n = Book.FindName(address.Trim())
                If n IsNot Nothing Then Return n.RefersToRange
                Dim sheetName As String = Nothing
                Dim rects = A1.ParseRef(address, sheetName)
                If rects Is Nothing OrElse rects.Count = 0 Then Return Nothing
                Dim ws = If(sheetName Is Nothing, Sheet, Book.FindSheet(sheetName))
                Return If(ws Is Nothing, Nothing, New IRange(ws, rects))
            End Get
        End Property
        Public Function Offset(rowOffset As Integer, columnOffset As Integer) As IRange
            Return New IRange(Sheet, Areas.Select(Function(a) a.Offset(rowOffset, columnOffset)))
        End Function
        ''' <summary>The cells in both ranges, or Nothing.</summary>
        Public Function Intersect(range As IRange) As IRange
            If range Is Nothing OrElse range.Sheet IsNot Sheet Then Return Nothing
            Dim res As New List(Of Rect)
            For Each a In Areas
                For Each b In range.Areas
                    Dim x = a.Intersect(b)
                    If x.HasValue Then res.Add(x.Value)
                Next
            Next
            Return If(res.Count = 0, Nothing, New IRange(Sheet, res))
        End Function
        Public Function Union(range As IRange) As IRange
            If range Is Nothing Then Return Me
            If range.Sheet IsNot Sheet Then Throw New ArgumentException("The ranges are on different sheets.")
            Return New IRange(Sheet, Areas.Concat(range.Areas))
        End Function
        ''' <summary>The blocks left of the regions once this range's areas are taken out.</summary>
        Friend Function Outside(regions As List(Of Rect)) As List(Of Rect)
            Return regions.SelectMany(Function(g) Areas.Aggregate(New List(Of Rect) From {g}, Function(acc, a) acc.SelectMany(Function(x) x.Minus(a)).ToList())).ToList()
        End Function

        ''' <summary>The cell positions of one block: all of them, or only the cells that exist when the block is large.</summary>
        Friend Iterator Function Positions(a As Rect, Optional existingOnly As Boolean = False) As IEnumerable(Of (Row As Integer, Col As Integer))
            If existingOnly OrElse CLng(a.Rows) * a.Cols > Dense Then
                For Each kv In Sheet.CellsIn(a)
                    Yield (CInt(kv.Key \ 16384), CInt(kv.Key Mod 16384))
                Next
            Else
                For i = a.R1 To a.R2
                    For j = a.C1 To a.C2
                        Yield (i, j)
                    Next
                Next
            End If
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Areas.SelectMany(Function(a) Positions(a)).Select(Function(p) New IRange(Sheet, New Rect(p.Row, p.Col, p.Row, p.Col))).GetEnumerator()
        End Function
#End Region

#Region "Values"
        ''' <summary>One cell: Double, String, Boolean, an error text or Nothing. Several cells: Object(,).</summary>
        Public Property Value As Object
            Get
                If FirstArea.Rows = 1 AndAlso FirstArea.Cols = 1 Then Return CellValue(FirstArea.R1, FirstArea.C1)
                Dim res(FirstArea.Rows - 1, FirstArea.Cols - 1) As Object
                For i = 0 To FirstArea.Rows - 1
                    For j = 0 To FirstArea.Cols - 1
                        res(i, j) = CellValue(FirstArea.R1 + i, FirstArea.C1 + j)
                    Next
                Next
                Return res
            End Get
            Set(value As Object)
                Dim arr = TryCast(value, Array)
                For Each a In Areas
                    For Each p In Positions(a, value Is Nothing)
                        Dim v = value
                        If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                            Dim i = p.Row - a.R1 + arr.GetLowerBound(0), j = p.Col - a.C1 + arr.GetLowerBound(1)
                            v = If(i <= arr.GetUpperBound(0) AndAlso j <= arr.GetUpperBound(1), arr.GetValue(i, j), Nothing)
                        End If
                        SetCellValue(p.Row, p.Col, v)
                    Next
                Next
            End Set
        End Property

        Private Function CellValue(r As Integer, c As Integer) As Object
            Dim x = Sheet.GetCell(r, c)
            If x Is Nothing Then Return Nothing
            If x.Formula IsNot Nothing Then Book.EnsureCalculated()
            If TypeOf x.Value Is CellError Then Return x.Value.ToString()
            Return x.Value
        End Function

        Private Sub SetCellValue(r As Integer, c As Integer, v As Object)
            If TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then v = Nothing
            If v Is Nothing Then
                Dim old = Sheet.GetCell(r, c)
                If old IsNot Nothing Then old.Value = Nothing : old.Formula = Nothing : Sheet.Tidy(r, c) : Book.CellChanged(Sheet, r, c)
                Return
            End If
            Dim x = Sheet.MakeCell(r, c)
            x.Formula = Nothing
            SetConstant(x, v, r, c)
            Book.CellChanged(Sheet, r, c)
        End Sub

        Private Sub SetConstant(x As Cell, v As Object, r As Integer, c As Integer)
            If TypeOf v Is Date Then
                x.Value = CDate(v).ToOADate()
                If Sheet.StyleAt(r, c).NumberFormat = "General" Then
                    Dim s = Sheet.StyleAt(r, c).Clone()
                    s.NumberFormat = If(CDate(v).TimeOfDay = TimeSpan.Zero, "yyyy/m/d", "yyyy/m/d h:mm")
                    x.Style = s
                End If
            ElseIf TypeOf v Is String AndAlso CStr(v).StartsWith("'") Then
                ' As in a spreadsheet, a leading apostrophe only marks the entry as text.
                x.Value = CStr(v).Substring(1)
            ElseIf TypeOf v Is Boolean OrElse TypeOf v Is String OrElse TypeOf v Is CellError Then
                x.Value = v
            ElseIf TypeOf v Is Char Then
                x.Value = v.ToString()
            ElseIf TypeOf v Is IConvertible AndAlso IsNumeric(v) Then
                x.Value = Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Else
                x.Value = v.ToString()
            End If
        End Sub

        ''' <summary>"=..." for a formula cell, else the constant as entered; setting it works like typing into the cells.</summary>
        Public Property Formula As String
            Get
                Dim x = Sheet.GetCell(FirstArea.R1, FirstArea.C1)
                If x Is Nothing Then Return ""
                If x.Formula IsNot Nothing Then Return "=" & x.Formula
                If TypeOf x.Value Is Double Then Return CDbl(x.Value).ToString("R", Culture)
                If TypeOf x.Value Is Boolean Then Return If(CBool(x.Value), "TRUE", "FALSE")
                Return If(x.Value Is Nothing, "", x.Value.ToString())
            End Get
            Set(value As String)
                Dim s = If(value, "")
                For Each a In Areas
                    For Each p In Positions(a, s = "")
                        If s.StartsWith("=") AndAlso s.Length > 1 Then
                            Dim x = Sheet.MakeCell(p.Row, p.Col)
                            x.Formula = A1.OffsetFormula(s.Substring(1), p.Row - a.R1, p.Col - a.C1)
                            x.Value = Nothing
                            Book.CellChanged(Sheet, p.Row, p.Col)
                        Else
                            SetCellValue(p.Row, p.Col, ParseEntry(s))
                        End If
                    Next
                Next
            End Set
        End Property

        ''' <summary>What a typed entry is read as: a number, TRUE or FALSE, a date, else the text as typed (Nothing when empty).</summary>
        Friend Function ParseEntry(s As String) As Object
            Dim d As Double
            If s = "" Then Return Nothing
            If s.StartsWith("'") Then Return s
            If Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, Culture, d) Then Return d
            If s.Equals("TRUE", StringComparison.OrdinalIgnoreCase) Then Return True
            If s.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim t As Date
            If (s.Contains("-") OrElse s.Contains("/") OrElse s.Contains(":")) AndAlso Date.TryParse(s, Culture, DateTimeStyles.None, t) Then Return t
            Return s
        End Function

        ''' <summary>The top-left cell's value as displayed with its number format.</summary>
        Public ReadOnly Property Text As String
            Get
                Dim v = CellValue(FirstArea.R1, FirstArea.C1)
                Return NpoiIO.FormatValue(v, Sheet.StyleAt(FirstArea.R1, FirstArea.C1).NumberFormat, Culture)
            End Get
        End Property
        Public ReadOnly Property HasFormula As Boolean
            Get
                Return Areas.Any(Function(a) Sheet.CellsIn(a).Any(Function(kv) kv.Value.Formula IsNot Nothing))
            End Get
        End Property
        Public ReadOnly Property ValueType As ValueType
            Get
                Dim x = Sheet.GetCell(FirstArea.R1, FirstArea.C1)
                If x Is Nothing Then Return ValueType.Empty
                If x.Formula IsNot Nothing Then Book.EnsureCalculated()
                If TypeOf x.Value Is Double Then Return ValueType.Number
                If TypeOf x.Value Is String Then Return ValueType.Text
                If TypeOf x.Value Is Boolean Then Return ValueType.Logical
                If TypeOf x.Value Is CellError Then Return ValueType.Error
                Return ValueType.Empty
            End Get
        End Property

        Public Sub ClearContents()
            For Each a In Areas
                For Each p In Positions(a, True)
                    SetCellValue(p.Row, p.Col, Nothing)
                Next
            Next
        End Sub
#End Region

#Region "Formats"
        Private Function TopStyle() As StyleDesc
            Return Sheet.StyleAt(FirstArea.R1, FirstArea.C1)
        End Function

        ''' <summary>Applies a change to the format of every cell, and of the rows or columns when whole ones are given.</summary>
        Friend Sub ChangeStyle(change As Action(Of StyleDesc))
            Dim done As New Dictionary(Of StyleDesc, StyleDesc)
            Dim apply = Function(s As StyleDesc) As StyleDesc
                            Dim n As StyleDesc = Nothing
                            If Not done.TryGetValue(s, n) Then
                                n = s.Clone() : change(n) : done(s) = n
                            End If
                            Return n
                        End Function
            For Each a In Areas
                If a.EntireRows AndAlso a.EntireCols Then
                    Sheet.SheetStyle = apply(If(Sheet.SheetStyle, Book.DefaultStyle))
                    For Each k In Sheet.RowStyles.Keys.ToArray()
                        Sheet.RowStyles(k) = apply(Sheet.RowStyles(k))
                    Next
                    For Each k In Sheet.ColStyles.Keys.ToArray()
                        Sheet.ColStyles(k) = apply(Sheet.ColStyles(k))
                    Next
                ElseIf a.EntireRows Then
                    For i = a.R1 To a.R2
                        Sheet.RowStyles(i) = apply(Sheet.BaseStyle(i, -1))
                    Next
                ElseIf a.EntireCols Then
                    For j = a.C1 To a.C2
                        Sheet.ColStyles(j) = apply(Sheet.BaseStyle(-1, j))
                    Next
                End If
                For Each p In Positions(a, a.EntireRows OrElse a.EntireCols)
                    Dim x = Sheet.MakeCell(p.Row, p.Col)
                    x.Style = apply(If(x.Style, Sheet.BaseStyle(p.Row, p.Col)))
                Next
            Next
            Book.Touched()
        End Sub

        Public Property NumberFormat As String
            Get
                Return TopStyle().NumberFormat
            End Get
            Set(value As String)
                ChangeStyle(Sub(s) s.NumberFormat = If(String.IsNullOrEmpty(value), "General", value))
            End Set
        End Property
        Public ReadOnly Property NumberFormatDefined As Boolean
            Get
                Return True
            End Get
        End Property
        Public Property Locked As Boolean
            Get
                Return TopStyle().Locked
            End Get
            Set(value As Boolean)
                ChangeStyle(Sub(s) s.Locked = value)
            End Set
        End Property
        Public Property FormulaHidden As Boolean
            Get
                Return TopStyle().Hidden
            End Get
            Set(value As Boolean)
                ChangeStyle(Sub(s) s.Hidden = value)
            End Set
        End Property
        ''' <summary>Text rotation in degrees (-90 to 90), or 255 for vertical text.</summary>
        Public Property Orientation As Integer
            Get
                Return TopStyle().Rotation
            End Get
            Set(value As Integer)
                ChangeStyle(Sub(s) s.Rotation = value)
            End Set
        End Property
        Public Property HorizontalAlignment As HAlign
            Get
                Return CType(TopStyle().HAlign, HAlign)
            End Get
            Set(value As HAlign)
                ChangeStyle(Sub(s) s.HAlign = value)
            End Set
        End Property
        Public Property VerticalAlignment As VAlign
            Get
                Return CType(TopStyle().VAlign, VAlign)
            End Get
            Set(value As VAlign)
                ChangeStyle(Sub(s) s.VAlign = value)
            End Set
        End Property
        Public Property WrapText As Boolean
            Get
                Return TopStyle().Wrap
            End Get
            Set(value As Boolean)
                ChangeStyle(Sub(s) s.Wrap = value)
            End Set
        End Property
        ''' <summary>False when the sheet is protected and the cell is locked.</summary>
        Public ReadOnly Property AllowEdit As Boolean
            Get
                Return Not (Sheet.ProtectContents AndAlso Locked)
            End Get
        End Property
        Public ReadOnly Property Font As IFont
            Get
                Return New IFont(AddressOf TopStyle, AddressOf ChangeStyle)
            End Get
        End Property
        Public ReadOnly Property Interior As IInterior
            Get
                Return New IInterior(AddressOf TopStyle, AddressOf ChangeStyle)
            End Get
        End Property
        Public ReadOnly Property Borders As IBorders
            Get
                Return New IBorders(Me)
            End Get
        End Property

        Public Property Hidden As Boolean
            Get
                If FirstArea.EntireCols AndAlso Not FirstArea.EntireRows Then Return Enumerable.Range(FirstArea.C1, FirstArea.Cols).All(AddressOf Sheet.HiddenCols.Contains)
                If FirstArea.EntireRows AndAlso Not FirstArea.EntireCols Then Return Enumerable.Range(FirstArea.R1, FirstArea.Rows).All(AddressOf Sheet.HiddenRows.Contains)
                Return Sheet.HiddenRows.Contains(FirstArea.R1) OrElse Sheet.HiddenCols.Contains(FirstArea.C1)
            End Get
            Set(value As Boolean)
                Dim target = If(FirstArea.EntireCols AndAlso Not FirstArea.EntireRows, Sheet.HiddenCols, Sheet.HiddenRows)
                Dim first = If(target Is Sheet.HiddenCols, FirstArea.C1, FirstArea.R1), count = If(target Is Sheet.HiddenCols, FirstArea.Cols, FirstArea.Rows)
                For i = first To first + count - 1
                    If value Then target.Add(i) Else target.Remove(i)
                Next
            End Set
        End Property
        ''' <summary>Width of the first column in characters.</summary>
        Public Property ColumnWidth As Double
            Get
                Return Sheet.ColWidth(FirstArea.C1)
            End Get
            Set(value As Double)
                For j = FirstArea.C1 To FirstArea.C2
                    Sheet.ColWidths(j) = value
                Next
                Book.Touched()
            End Set
        End Property
        ''' <summary>Height of the first row in points.</summary>
        Public Property RowHeight As Double
            Get
                Return Sheet.RowPoints(FirstArea.R1)
            End Get
            Set(value As Double)
                For i = FirstArea.R1 To FirstArea.R2
                    Sheet.RowHeights(i) = value
                Next
                Book.Touched()
            End Set
        End Property
        Public ReadOnly Property Width As Double
            Get
                Return Sheet.ColsPoints(FirstArea.C1, FirstArea.C2)
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return Sheet.RowsPoints(FirstArea.R1, FirstArea.R2)
            End Get
        End Property
        ''' <summary>Sizes whole rows to their font and line count, whole columns to their longest text.</summary>
        Public Sub AutoFit()
            If FirstArea.EntireCols AndAlso Not FirstArea.EntireRows Then
                For Each j In Enumerable.Range(FirstArea.C1, FirstArea.Cols)
                    Dim len = Sheet.CellsIn(New Rect(0, j, A1.MaxRow, j)).Select(Function(kv) New IRange(Sheet, New Rect(CInt(kv.Key \ 16384), j, CInt(kv.Key \ 16384), j)).Text.Length).DefaultIfEmpty(0).Max()
                    If len > 0 Then Sheet.ColWidths(j) = Math.Min(255, len + 1.0)
                Next
            Else
                For Each i In Enumerable.Range(FirstArea.R1, Math.Min(FirstArea.Rows, 10000))
                    Dim h = Sheet.CellsIn(New Rect(i, 0, i, A1.MaxCol)).Select(Function(kv) If(kv.Value.Style, Sheet.BaseStyle(i, 0)).FontSize * 1.275 * (1 + If(kv.Value.Value Is Nothing, 0, kv.Value.Value.ToString().Count(Function(ch) ch = vbLf)))).DefaultIfEmpty(Sheet.DefaultRowHeight).Max()
                    Sheet.RowHeights(i) = h
                Next
            End If
            Book.Touched()
        End Sub
#End Region

#Region "Merge, rules, names"
        ''' <summary>The merged block holding the top-left cell, or this range.</summary>
        Public ReadOnly Property MergeArea As IRange
            Get
                Dim m = Sheet.MergeAt(FirstArea.R1, FirstArea.C1)
                Return If(m.HasValue, New IRange(Sheet, m.Value), Me)
            End Get
        End Property
        Public Property MergeCells As Boolean
            Get
                Return Sheet.MergeAt(FirstArea.R1, FirstArea.C1).HasValue
            End Get
            Set(value As Boolean)
                If value Then Merge() Else UnMerge()
            End Set
        End Property
        Public Sub Merge()
            UnMerge()
            Sheet.Merges.AddRange(Areas.Where(Function(a) a.Rows > 1 OrElse a.Cols > 1))
            Book.Touched()
        End Sub
        Public Sub UnMerge()
            Sheet.Merges.RemoveAll(Function(m) Areas.Any(Function(a) a.Intersect(m).HasValue))
            Book.Touched()
        End Sub
        Public ReadOnly Property Validation As IValidation
            Get
                Return New IValidation(Me)
            End Get
        End Property
        Public ReadOnly Property HasValidation As Boolean
            Get
                Return Sheet.Validations.Any(Function(v) v.Regions.Any(Function(g) Areas.Any(Function(a) a.Intersect(g).HasValue)))
            End Get
        End Property
        Public ReadOnly Property ValidationDefined As Boolean
            Get
                Return New IValidation(Me).Rule IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property FormatConditions As IFormatConditions
            Get
                Return New IFormatConditions(Me)
            End Get
        End Property
        ''' <summary>Puts the filter on this range, or takes the sheet's filter off (showing all rows) when it has one.</summary>
        Public Sub AutoFilter()
            If Sheet.FilterArea.HasValue Then
                Sheet.AutoFilter.ShowAllData()
                Sheet.FilterArea = Nothing
            Else
                Sheet.FilterArea = FirstArea
            End If
            Book.Touched()
        End Sub
        Public ReadOnly Property Hyperlinks As IHyperlinks
            Get
                Return New IHyperlinks(Me)
            End Get
        End Property
        ''' <summary>The comment of the top-left cell, or Nothing.</summary>
        Public ReadOnly Property Comment As IComment
            Get
                Dim x = Sheet.GetCell(FirstArea.R1, FirstArea.C1)
                Return If(x Is Nothing OrElse x.Comment Is Nothing, Nothing, New IComment(x.Comment))
            End Get
        End Property
        ''' <summary>Gives the top-left cell the comment text, in place of any it had.</summary>
        Public Function AddComment(text As String) As IComment
            Sheet.MakeCell(FirstArea.R1, FirstArea.C1).Comment = If(text, "")
            Book.Touched()
            Return Comment
        End Function
        ''' <summary>Removes the comments of the cells.</summary>
        Public Sub ClearComments()
            For Each a In Areas
                For Each kv In Sheet.CellsIn(a)
                    kv.Value.Comment = Nothing
                    Sheet.Tidy(CInt(kv.Key \ 16384), CInt(kv.Key Mod 16384))
                Next
            Next
            Book.Touched()
        End Sub
        ''' <summary>The defined name that refers to exactly this range, or Nothing.</summary>
        Public ReadOnly Property Name As String
            Get
                For Each n In Book.NameList
                    Dim x = n.RefersToRange
                    If x IsNot Nothing AndAlso x.Sheet Is Sheet AndAlso x.Areas.SequenceEqual(Areas) Then Return n.Name
                Next
                Return Nothing
            End Get
        End Property
#End Region

#Region "Operations"
        ''' <summary>Makes this the selection of its sheet, and the sheet the active one.</summary>
        Public Sub [Select]()
            Book.Activate(Sheet)
            Sheet.Selection = FirstArea
            Book.OnSelect(Me)
        End Sub

        ''' <summary>Deletes the cells and moves the cells below up; whole columns move the columns right of them left.</summary>
        Public Sub Delete()
            If FirstArea.EntireCols AndAlso Not FirstArea.EntireRows Then
                For Each a In Areas.OrderByDescending(Function(x) x.C1)
                    Sheet.ShiftCols(a.C1, -a.Cols, a.R1, a.R2)
                Next
                Return
            End If
            For Each a In Areas.OrderByDescending(Function(x) x.R1)
                Sheet.ShiftRows(a.R1, -a.Rows, a.C1, a.C2)
            Next
        End Sub
        ''' <summary>Inserts cells above this range, moving the cells below down (whole rows for EntireRow); whole columns go in left of this range.</summary>
        Public Sub Insert(shift As InsertShiftDirection)
            If FirstArea.EntireCols AndAlso Not FirstArea.EntireRows Then
                For Each a In Areas.OrderByDescending(Function(x) x.C1)
                    Sheet.ShiftCols(a.C1, a.Cols, a.R1, a.R2)
                Next
                Return
            End If
            If shift = InsertShiftDirection.Right AndAlso Not FirstArea.EntireRows Then Throw New NotSupportedException("The SpreadsheetGear stand-in inserts rows, columns and cells shifted down only.")
            For Each a In Areas.OrderByDescending(Function(x) x.R1)
                Sheet.ShiftRows(a.R1, a.Rows, a.C1, a.C2)
            Next
        End Sub

        ''' <summary>Copies the cells (values, formulas with relative references moved, formats, merges and validation) to the destination's top-left cell, repeated down and across as often as the source fits into a larger destination.</summary>
        Public Sub Copy(destination As IRange, Optional pasteType As PasteType = PasteType.All, Optional pasteOperation As PasteOperation = PasteOperation.None, Optional skipBlanks As Boolean = False, Optional transpose As Boolean = False)
            Dim down = Math.Max(1, destination.FirstArea.Rows \ FirstArea.Rows), across = Math.Max(1, destination.FirstArea.Cols \ FirstArea.Cols)
            If down > 1 OrElse across > 1 Then
                For i = 0 To down - 1
                    For j = 0 To across - 1
                        Dim r1 = destination.FirstArea.R1 + i * FirstArea.Rows, c1 = destination.FirstArea.C1 + j * FirstArea.Cols
                        Copy(New IRange(destination.Sheet, New Rect(r1, c1, r1, c1)), pasteType, pasteOperation, skipBlanks, transpose)
                    Next
                Next
                Return
            End If
            If pasteType > PasteType.Values Then Throw New NotSupportedException("The SpreadsheetGear stand-in pastes all, formulas, values or formats only.")
            If pasteOperation <> PasteOperation.None OrElse transpose Then CopyCombined(destination, pasteType, pasteOperation, skipBlanks, transpose) : Return
            Dim src = FirstArea, dst = destination.Sheet
            Dim dr = destination.FirstArea.R1 - src.R1, dc = destination.FirstArea.C1 - src.C1
            Dim target = src.Offset(dr, dc)
            Dim values = pasteType <> PasteType.Formats, formats = pasteType = PasteType.All OrElse pasteType = PasteType.Formats
            Dim items = Sheet.CellsIn(src).Select(Function(kv) (Row:=CInt(kv.Key \ 16384), Col:=CInt(kv.Key Mod 16384), Cell:=kv.Value.Copy())).ToList()
            If src.EntireRows AndAlso formats Then
                For i = src.R1 To src.R2
                    Dim h As Double, s As StyleDesc = Nothing
                    If Sheet.RowHeights.TryGetValue(i, h) Then dst.RowHeights(i + dr) = h Else dst.RowHeights.Remove(i + dr)
                    If Sheet.RowStyles.TryGetValue(i, s) Then dst.RowStyles(i + dr) = s Else dst.RowStyles.Remove(i + dr)
                Next
            End If
            CopyAreas(dst, Function(x) x.Offset(dr, dc), pasteType)
            If Not skipBlanks Then
                For Each kv In dst.CellsIn(target)
                    If pasteType = PasteType.All Then
                        dst.CellMap.Remove(kv.Key)
                    Else
                        If values Then kv.Value.Value = Nothing : kv.Value.Formula = Nothing
                        If formats Then kv.Value.Style = Nothing
                    End If
                Next
            End If
            For Each it In items
                If skipBlanks AndAlso it.Cell.Value Is Nothing AndAlso it.Cell.Formula Is Nothing Then Continue For
                Dim x = dst.MakeCell(it.Row + dr, it.Col + dc)
                If values Then
                    If pasteType = PasteType.Values Then
                        x.Value = it.Cell.Value : x.Formula = Nothing
                    Else
                        x.Value = it.Cell.Value
                        x.Formula = If(it.Cell.Formula Is Nothing, Nothing, A1.OffsetFormula(it.Cell.Formula, dr, dc))
                    End If
                End If
                If formats Then x.Style = it.Cell.Style
                dst.Tidy(it.Row + dr, it.Col + dc)
            Next
            dst.Book.Changed()
        End Sub

        ''' <summary>The first cell after "after" whose value (or formula) matches, or Nothing; nothing matches an empty "what".</summary>
        Public Function Find(what As Object, after As IRange, lookIn As FindLookIn, lookAt As LookAt, searchOrder As SearchOrder, searchDirection As SearchDirection, matchCase As Boolean) As IRange
            Dim key = If(what, "").ToString()
            If key = "" Then Return Nothing
            Dim cmp = If(matchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim found = Areas.SelectMany(Function(a) Sheet.CellsIn(a)).Select(Function(kv) (Row:=CInt(kv.Key \ 16384), Col:=CInt(kv.Key Mod 16384))).Distinct().
                Where(Function(p)
                          Dim c = New IRange(Sheet, New Rect(p.Row, p.Col, p.Row, p.Col))
                          Dim s = If(lookIn = FindLookIn.Formulas, c.Formula, c.Text)
                          Return If(lookAt = LookAt.Whole, String.Equals(s, key, cmp), s.IndexOf(key, cmp) >= 0)
                      End Function).ToList()
            If found.Count = 0 Then Return Nothing
            Dim order = Function(p As (Row As Integer, Col As Integer)) As Long
                            Return If(searchOrder = SearchOrder.ByColumns, CLng(p.Col) * (A1.MaxRow + 1) + p.Row, CLng(p.Row) * (A1.MaxCol + 1) + p.Col)
                        End Function
            found = found.OrderBy(order).ToList()
            If searchDirection = SearchDirection.Previous Then found.Reverse()
            Dim start = If(after Is Nothing, -1L, order((after.FirstArea.R1, after.FirstArea.C1)))
            Dim idx = found.FindIndex(Function(p) If(searchDirection = SearchDirection.Previous, order(p) < start, order(p) > start))
            Dim hit = found(Math.Max(idx, 0))
            Return New IRange(Sheet, New Rect(hit.Row, hit.Col, hit.Row, hit.Col))
        End Function

        ''' <summary>Paste special with an operation (the source's numbers are added to, subtracted from, multiplied with or divided into
        ''' the destination's, blanks counting as 0; formulas are joined; text is pasted as it is) or transposed (rows become columns).</summary>
        Private Sub CopyCombined(destination As IRange, pasteType As PasteType, op As PasteOperation, skipBlanks As Boolean, transpose As Boolean)
            Dim src = FirstArea, dst = destination.Sheet, t = destination.FirstArea
            Dim values = pasteType <> PasteType.Formats, formats = pasteType = PasteType.All OrElse pasteType = PasteType.Formats
            Dim place = Function(r As Integer, c As Integer) As (Row As Integer, Col As Integer)
                            Return If(transpose, (t.R1 + c - src.C1, t.C1 + r - src.R1), (t.R1 + r - src.R1, t.C1 + c - src.C1))
                        End Function
            Dim moved = Function(x As Rect) New Rect(place(x.R1, x.C1).Row, place(x.R1, x.C1).Col, place(x.R2, x.C2).Row, place(x.R2, x.C2).Col)
            ' Transposed, a relative reference's row and column distances from its cell change places.
            Dim follow = Function(f As String, r As Integer, c As Integer, tr As Integer, tc As Integer) As String
                             If Not transpose Then Return A1.OffsetFormula(f, tr - r, tc - c)
                             Return A1.MapRefs(f, Function(k)
                                                      Dim r1 = If(k.AbsR1, k.R1, tr + If(k.AbsC1, k.R1 - r, k.C1 - c)), c1 = If(k.AbsC1, k.C1, tc + If(k.AbsR1, k.C1 - c, k.R1 - r))
                                                      Dim r2 = If(k.AbsR2, k.R2, tr + If(k.AbsC2, k.R2 - r, k.C2 - c)), c2 = If(k.AbsC2, k.C2, tc + If(k.AbsR2, k.C2 - c, k.R2 - r))
                                                      If Math.Min(r1, r2) < 0 OrElse Math.Min(c1, c2) < 0 OrElse Math.Max(r1, r2) > A1.MaxRow OrElse Math.Max(c1, c2) > A1.MaxCol Then Return "#REF!"
                                                      k.R1 = Math.Min(r1, r2) : k.R2 = Math.Max(r1, r2) : k.C1 = Math.Min(c1, c2) : k.C2 = Math.Max(c1, c2)
                                                      Return k.ToString()
                                                  End Function)
                         End Function
            Dim items = Positions(src).Select(Function(p) (p.Row, p.Col, Cell:=Sheet.GetCell(p.Row, p.Col)?.Copy())).ToList()
            CopyAreas(dst, moved, pasteType)
            Dim num = Function(v As Object) As Double?
                          If v Is Nothing Then Return 0
                          Return If(TypeOf v Is Double, CDbl(v), CType(Nothing, Double?))
                      End Function
            Dim sym = " +-*/".Substring(CInt(op), 1)
            For Each it In items
                Dim sc = it.Cell
                If skipBlanks AndAlso (sc Is Nothing OrElse (sc.Value Is Nothing AndAlso sc.Formula Is Nothing)) Then Continue For
                Dim tp = place(it.Row, it.Col)
                If tp.Row > A1.MaxRow OrElse tp.Col > A1.MaxCol Then Continue For
                Dim x = dst.MakeCell(tp.Row, tp.Col)
                If values Then
                    Dim f = If(sc Is Nothing OrElse sc.Formula Is Nothing OrElse pasteType = PasteType.Values, Nothing, follow(sc.Formula, it.Row, it.Col, tp.Row, tp.Col))
                    Dim v = sc?.Value
                    If op = PasteOperation.None Then
                        x.Formula = f : x.Value = v
                    ElseIf f IsNot Nothing OrElse x.Formula IsNot Nothing Then
                        Dim a = If(x.Formula, num(x.Value)?.ToString("R", CultureInfo.InvariantCulture)), b = If(f, num(v)?.ToString("R", CultureInfo.InvariantCulture))
                        If a IsNot Nothing AndAlso b IsNot Nothing Then
                            x.Formula = "(" & a & ")" & sym & "(" & b & ")" : x.Value = Nothing
                        ElseIf b Is Nothing Then
                            x.Formula = Nothing : x.Value = v
                        End If
                    ElseIf Not num(v).HasValue Then
                        x.Value = v
                    ElseIf num(x.Value).HasValue Then
                        Dim a = num(x.Value).Value, b = num(v).Value
                        x.Value = If(op = PasteOperation.Add, a + b, If(op = PasteOperation.Subtract, a - b, If(op = PasteOperation.Multiply, a * b, If(b = 0, New CellError("#DIV/0!"), CObj(a / b)))))
                    End If
                End If
                If formats Then x.Style = sc?.Style
                dst.Tidy(tp.Row, tp.Col)
            Next
            dst.Book.Changed()
        End Sub

        ''' <summary>Copy's merges (formats) and validation (all, on the same sheet), put where move puts a block of this range.</summary>
        Private Sub CopyAreas(dst As IWorksheet, move As Func(Of Rect, Rect), pasteType As PasteType)
            If pasteType = PasteType.All OrElse pasteType = PasteType.Formats Then
                Dim merges = Sheet.Merges.Where(Function(m) FirstArea.Intersect(m).HasValue).Select(move).ToList()
                dst.Merges.RemoveAll(Function(m) move(FirstArea).Intersect(m).HasValue)
                dst.Merges.AddRange(merges)
            End If
            If pasteType = PasteType.All AndAlso dst Is Sheet Then
                For Each v In Sheet.Validations
                    v.Regions.AddRange(v.Regions.Select(Function(g) FirstArea.Intersect(g)).Where(Function(x) x.HasValue).Select(Function(x) move(x.Value)).ToList())
                Next
            End If
        End Sub

        ''' <summary>Sorts the rows of the range by up to three key columns (counted from the range's first column).</summary>
        Public Sub Sort(orientation As SortOrientation, caseSensitive As Boolean, key1 As SortKey, Optional key2 As SortKey = Nothing, Optional key3 As SortKey = Nothing)
            If orientation <> SortOrientation.Rows Then Throw New NotSupportedException("The SpreadsheetGear stand-in sorts rows only.")
            Dim keys = {key1, key2, key3}.Where(Function(k) k IsNot Nothing).ToList()
            Dim rows = Enumerable.Range(FirstArea.R1, FirstArea.Rows).Select(Function(i) Enumerable.Range(FirstArea.C1, FirstArea.Cols).Select(Function(j) Sheet.GetCell(i, j)).ToArray()).ToList()
            Dim rank = Function(c As Cell, opt As SortDataOption) As (Kind As Integer, Num As Double, Str As String)
                           Dim v = If(c Is Nothing, Nothing, c.Value)
                           Dim d As Double
                           If TypeOf v Is Double Then Return (0, CDbl(v), "")
                           If TypeOf v Is String AndAlso opt = SortDataOption.TextAsNumbers AndAlso Double.TryParse(CStr(v), NumberStyles.Float, Culture, d) Then Return (0, d, "")
                           If TypeOf v Is String Then Return (1, 0, CStr(v))
                           If TypeOf v Is Boolean Then Return (2, If(CBool(v), 1, 0), "")
                           If TypeOf v Is CellError Then Return (3, 0, "")
                           Return (4, 0, "")
                       End Function
            Dim comparison = Function(x As Cell(), y As Cell()) As Integer
                                 For Each k In keys
                                     Dim a = rank(x(k.Key), k.DataOption), b = rank(y(k.Key), k.DataOption)
                                     Dim res = a.Kind.CompareTo(b.Kind)
                                     If res = 0 Then res = If(a.Kind = 0 OrElse a.Kind = 2, a.Num.CompareTo(b.Num), String.Compare(a.Str, b.Str, If(caseSensitive, StringComparison.CurrentCulture, StringComparison.CurrentCultureIgnoreCase)))
                                     If res <> 0 Then Return If(k.Order = SortOrder.Descending AndAlso a.Kind < 4 AndAlso b.Kind < 4, -res, res)
                                 Next
                                 Return 0
                             End Function
            Dim indexed = rows.Select(Function(cells, i) (cells, i)).ToList()
            Dim sorted = indexed.OrderBy(Function(t) t, Comparer(Of (Cell(), Integer)).Create(Function(x, y)
                                                                                                  Dim res = comparison(x.Item1, y.Item1)
                                                                                                  Return If(res <> 0, res, x.Item2.CompareTo(y.Item2))
                                                                                              End Function)).ToList()
            For i = 0 To sorted.Count - 1
                Dim fromRow = FirstArea.R1 + sorted(i).Item2
                For j = 0 To FirstArea.Cols - 1
                    Dim c = sorted(i).Item1(j)
                    Dim k = IWorksheet.Key(FirstArea.R1 + i, FirstArea.C1 + j)
                    If c Is Nothing Then
                        Sheet.CellMap.Remove(k)
                    Else
                        Dim n = c.Copy()
                        If n.Formula IsNot Nothing Then n.Formula = A1.OffsetFormula(n.Formula, FirstArea.R1 + i - fromRow, 0)
                        Sheet.CellMap(k) = n
                    End If
                Next
            Next
            Book.Changed()
        End Sub
#End Region
    End Class

    ''' <summary>A font read from one format and written to all formats it stands for.</summary>
    Public Class IFont
        Private ReadOnly _get As Func(Of StyleDesc), _set As Action(Of Action(Of StyleDesc))
        Friend Sub New(getter As Func(Of StyleDesc), setter As Action(Of Action(Of StyleDesc)))
            _get = getter : _set = setter
        End Sub
        Public Property Name As String
            Get
                Return _get().FontName
            End Get
            Set(value As String)
                _set(Sub(s) s.FontName = value)
            End Set
        End Property
        Public Property Size As Double
            Get
                Return _get().FontSize
            End Get
            Set(value As Double)
                _set(Sub(s) s.FontSize = value)
            End Set
        End Property
        Public Property Bold As Boolean
            Get
                Return _get().Bold
            End Get
            Set(value As Boolean)
                _set(Sub(s) s.Bold = value)
            End Set
        End Property
        Public Property Italic As Boolean
            Get
                Return _get().Italic
            End Get
            Set(value As Boolean)
                _set(Sub(s) s.Italic = value)
            End Set
        End Property
        Public Property Underline As UnderlineStyle
            Get
                Return CType(_get().Underline, UnderlineStyle)
            End Get
            Set(value As UnderlineStyle)
                _set(Sub(s) s.Underline = CByte(value))
            End Set
        End Property
        Public Property Shadow As Boolean
            Get
                Return _get().Shadow
            End Get
            Set(value As Boolean)
                _set(Sub(s) s.Shadow = value)
            End Set
        End Property
        Public Property Subscript As Boolean
            Get
                Return _get().TypeOffset = 2
            End Get
            Set(value As Boolean)
                _set(Sub(s) s.TypeOffset = If(value, 2S, 0S))
            End Set
        End Property
        Public Property Color As Color
            Get
                Return Color.FromArgb(_get().FontColor)
            End Get
            Set(value As Color)
                _set(Sub(s) s.FontColor = value.ToArgb())
            End Set
        End Property
    End Class

    Public Class IInterior
        Private ReadOnly _get As Func(Of StyleDesc), _set As Action(Of Action(Of StyleDesc))
        Friend Sub New(getter As Func(Of StyleDesc), setter As Action(Of Action(Of StyleDesc)))
            _get = getter : _set = setter
        End Sub
        ''' <summary>Setting a colour also sets a solid pattern.</summary>
        Public Property Color As Color
            Get
                Return Color.FromArgb(_get().FillColor)
            End Get
            Set(value As Color)
                _set(Sub(s)
                         s.FillColor = value.ToArgb()
                         If s.Pattern = 0 Then s.Pattern = 1
                     End Sub)
            End Set
        End Property
        ''' <summary>1 to 56 from the standard palette; a negative index removes the fill.</summary>
        Public Property ColorIndex As Integer
            Get
                Return If(_get().Pattern = 0, -2, NpoiIO.PaletteIndex(_get().FillColor))
            End Get
            Set(value As Integer)
                _set(Sub(s)
                         If value < 0 Then
                             s.Pattern = 0
                         Else
                             s.FillColor = NpoiIO.PaletteColor(value) : s.Pattern = 1
                         End If
                     End Sub)
            End Set
        End Property
        Public Property Pattern As Pattern
            Get
                Return CType(_get().Pattern, Pattern)
            End Get
            Set(value As Pattern)
                _set(Sub(s) s.Pattern = value)
            End Set
        End Property
    End Class

    Public Class IBorders
        Private ReadOnly _range As IRange
        Friend Sub New(range As IRange)
            _range = range
        End Sub
        Default Public ReadOnly Property Item(index As BordersIndex) As IBorder
            Get
                Return New IBorder(_range, index)
            End Get
        End Property
    End Class

    ''' <summary>One edge of a range: the matching side of the cells along it (inside edges: between the cells).</summary>
    Public Class IBorder
        Private ReadOnly _range As IRange, _index As BordersIndex
        Friend Sub New(range As IRange, index As BordersIndex)
            _range = range : _index = index
        End Sub
        Private Function ReadSide() As Integer
            Select Case _index
                Case BordersIndex.InsideHorizontal : Return 3
                Case BordersIndex.InsideVertical : Return 2
                Case Else : Return CInt(_index)
            End Select
        End Function
        Private Sub Apply(change As Action(Of StyleDesc, Integer))
            For Each a In _range.Areas
                Dim parts As New List(Of (Rect, Integer))
                Select Case _index
                    Case BordersIndex.EdgeLeft : parts.Add((New Rect(a.R1, a.C1, a.R2, a.C1), 0))
                    Case BordersIndex.EdgeTop : parts.Add((New Rect(a.R1, a.C1, a.R1, a.C2), 1))
                    Case BordersIndex.EdgeRight : parts.Add((New Rect(a.R1, a.C2, a.R2, a.C2), 2))
                    Case BordersIndex.EdgeBottom : parts.Add((New Rect(a.R2, a.C1, a.R2, a.C2), 3))
                    Case BordersIndex.DiagonalDown : parts.Add((a, 4))
                    Case BordersIndex.DiagonalUp : parts.Add((a, 5))
                    Case BordersIndex.InsideVertical
                        If a.Cols > 1 Then parts.Add((New Rect(a.R1, a.C1, a.R2, a.C2 - 1), 2)) : parts.Add((New Rect(a.R1, a.C1 + 1, a.R2, a.C2), 0))
                    Case BordersIndex.InsideHorizontal
                        If a.Rows > 1 Then parts.Add((New Rect(a.R1, a.C1, a.R2 - 1, a.C2), 3)) : parts.Add((New Rect(a.R1 + 1, a.C1, a.R2, a.C2), 1))
                End Select
                For Each p In parts
                    Dim side = p.Item2
                    Call New IRange(_range.Sheet, p.Item1).ChangeStyle(Sub(s) change(s, side))
                Next
            Next
        End Sub
        Private Function Top() As StyleDesc
            Return _range.Sheet.StyleAt(_range.FirstArea.R1, _range.FirstArea.C1)
        End Function
        Public Property LineStyle As LineStyle
            Get
                Return Top().BorderLines(ReadSide())
            End Get
            Set(value As LineStyle)
                Apply(Sub(s, i) s.BorderLines(i) = value)
            End Set
        End Property
        Public Property Weight As BorderWeight
            Get
                Return Top().BorderWeights(ReadSide())
            End Get
            Set(value As BorderWeight)
                Apply(Sub(s, i)
                          s.BorderWeights(i) = value
                          If s.BorderLines(i) = LineStyle.None Then s.BorderLines(i) = LineStyle.Continuous
                      End Sub)
            End Set
        End Property
        Public Property Color As Color
            Get
                Return Color.FromArgb(Top().BorderColors(ReadSide()))
            End Get
            Set(value As Color)
                Apply(Sub(s, i) s.BorderColors(i) = value.ToArgb())
            End Set
        End Property
    End Class

    ''' <summary>The data validation of a range: the rule that covers its top-left cell.</summary>
    Public Class IValidation
        Private ReadOnly _range As IRange
        Friend Sub New(range As IRange)
            _range = range
        End Sub
        Friend Function Rule() As ValidationRule
            Return _range.Sheet.Validations.FirstOrDefault(Function(v) v.Regions.Any(Function(g) g.Contains(_range.FirstArea.R1, _range.FirstArea.C1)))
        End Function
        Private Function Read() As ValidationRule
            Return If(Rule(), New ValidationRule With {.Type = ValidationType.AnyValue})
        End Function
        Private Sub Write(change As Action(Of ValidationRule))
            Dim v = Rule()
            If v Is Nothing Then Throw New InvalidOperationException("The range has no data validation.")
            change(v)
        End Sub
        ''' <summary>Replaces any validation of the range with a new rule.</summary>
        Public Sub Add(type As ValidationType, Optional alertStyle As ValidationAlertStyle = ValidationAlertStyle.Stop, Optional [operator] As ValidationOperator = ValidationOperator.Between, Optional formula1 As Object = Nothing, Optional formula2 As Object = Nothing)
            Delete()
            Dim v As New ValidationRule With {.Type = type, .AlertStyle = alertStyle, .Operator = [operator], .Formula1 = If(formula1, "").ToString(), .Formula2 = If(formula2, "").ToString()}
            v.Regions.AddRange(_range.Areas)
            _range.Sheet.Validations.Add(v)
        End Sub
        Public Sub Delete()
            For Each v In _range.Sheet.Validations
                Dim rest = _range.Outside(v.Regions)
                v.Regions.Clear() : v.Regions.AddRange(rest)
            Next
            _range.Sheet.Validations.RemoveAll(Function(v) v.Regions.Count = 0)
        End Sub
        Public ReadOnly Property Type As ValidationType
            Get
                Return Read().Type
            End Get
        End Property
        Public ReadOnly Property AlertStyle As ValidationAlertStyle
            Get
                Return Read().AlertStyle
            End Get
        End Property
        Public ReadOnly Property [Operator] As ValidationOperator
            Get
                Return Read().Operator
            End Get
        End Property
        Public ReadOnly Property Formula1 As String
            Get
                Return Read().Formula1
            End Get
        End Property
        Public ReadOnly Property Formula2 As String
            Get
                Return Read().Formula2
            End Get
        End Property
        Public Property IgnoreBlank As Boolean
            Get
                Return Read().IgnoreBlank
            End Get
            Set(value As Boolean)
                Write(Sub(v) v.IgnoreBlank = value)
            End Set
        End Property
        Public Property InCellDropdown As Boolean
            Get
                Return Read().InCellDropdown
            End Get
            Set(value As Boolean)
                Write(Sub(v) v.InCellDropdown = value)
            End Set
        End Property
        Public Property ShowInputMessage As Boolean
            Get
                Return Read().ShowInput
            End Get
            Set(value As Boolean)
                Write(Sub(v) v.ShowInput = value)
            End Set
        End Property
        Public Property ShowError As Boolean
            Get
                Return Read().ShowError
            End Get
            Set(value As Boolean)
                Write(Sub(v) v.ShowError = value)
            End Set
        End Property
        Public Property InputTitle As String
            Get
                Return Read().InputTitle
            End Get
            Set(value As String)
                Write(Sub(v) v.InputTitle = If(value, ""))
            End Set
        End Property
        Public Property InputMessage As String
            Get
                Return Read().InputMessage
            End Get
            Set(value As String)
                Write(Sub(v) v.InputMessage = If(value, ""))
            End Set
        End Property
        Public Property ErrorTitle As String
            Get
                Return Read().ErrorTitle
            End Get
            Set(value As String)
                Write(Sub(v) v.ErrorTitle = If(value, ""))
            End Set
        End Property
        Public Property ErrorMessage As String
            Get
                Return Read().ErrorMessage
            End Get
            Set(value As String)
                Write(Sub(v) v.ErrorMessage = If(value, ""))
            End Set
        End Property
    End Class

    ''' <summary>The conditional formats that cover the range's top-left cell, in the order they were added.</summary>
    Public Class IFormatConditions
        Private ReadOnly _range As IRange
        Friend Sub New(range As IRange)
            _range = range
        End Sub
        Private Function List() As List(Of FormatRule)
            Return _range.Sheet.FormatRules.Where(Function(f) f.Regions.Any(Function(g) g.Contains(_range.FirstArea.R1, _range.FirstArea.C1))).ToList()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As IFormatCondition
            Get
                Return New IFormatCondition(List()(index))
            End Get
        End Property
        Public Function Add(type As FormatConditionType, [operator] As FormatConditionOperator, formula1 As String, formula2 As String) As IFormatCondition
            Dim f As New FormatRule With {.Type = type, .Operator = [operator], .Formula1 = If(formula1, ""), .Formula2 = If(formula2, "")}
            f.Regions.AddRange(_range.Areas)
            _range.Sheet.FormatRules.Add(f)
            Return New IFormatCondition(f)
        End Function
        Public Sub Delete()
            For Each f In _range.Sheet.FormatRules
                Dim rest = _range.Outside(f.Regions)
                f.Regions.Clear() : f.Regions.AddRange(rest)
            Next
            _range.Sheet.FormatRules.RemoveAll(Function(f) f.Regions.Count = 0)
        End Sub
    End Class

    Public Class IFormatCondition
        Private ReadOnly _rule As FormatRule
        Friend Sub New(rule As FormatRule)
            _rule = rule
        End Sub
        Public ReadOnly Property Type As FormatConditionType
            Get
                Return _rule.Type
            End Get
        End Property
        Public ReadOnly Property [Operator] As FormatConditionOperator
            Get
                Return _rule.Operator
            End Get
        End Property
        Public ReadOnly Property Formula1 As String
            Get
                Return _rule.Formula1
            End Get
        End Property
        Public ReadOnly Property Formula2 As String
            Get
                Return _rule.Formula2
            End Get
        End Property
        Public ReadOnly Property Font As IFont
            Get
                Return New IFont(Function() _rule.Style, Sub(change) change(_rule.Style))
            End Get
        End Property
        Public ReadOnly Property Interior As IInterior
            Get
                Return New IInterior(Function() _rule.Style, Sub(change) change(_rule.Style))
            End Get
        End Property
    End Class

    ''' <summary>A cell's comment (note).</summary>
    Public Class IComment
        Friend Sub New(text As String)
            Me.Text = text
        End Sub
        Public ReadOnly Property Text As String
    End Class

    ''' <summary>The hyperlinks that touch the range, in the order they were added.</summary>
    Public Class IHyperlinks
        Private ReadOnly _range As IRange
        Friend Sub New(range As IRange)
            _range = range
        End Sub
        Private Function List() As List(Of LinkData)
            Return _range.Sheet.Links.Where(Function(l) _range.Areas.Any(Function(a) a.Intersect(l.Area).HasValue)).ToList()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As IHyperlink
            Get
                Return New IHyperlink(List()(index))
            End Get
        End Property
        ''' <summary>Replaces the links on the anchor; the cell shows textToDisplay (or the address).</summary>
        Public Function Add(anchor As IRange, address As String, Optional subAddress As String = "", Optional screenTip As String = "", Optional textToDisplay As String = "") As IHyperlink
            Dim ws = anchor.Sheet
            ws.Links.RemoveAll(Function(x) anchor.FirstArea.Intersect(x.Area).HasValue)
            Dim l As New LinkData With {.Area = anchor.FirstArea, .Address = If(address, ""), .SubAddress = If(subAddress, ""), .ScreenTip = If(screenTip, ""), .TextToDisplay = If(textToDisplay, "")}
            ws.Links.Add(l)
            Dim shown = If(l.TextToDisplay <> "", l.TextToDisplay, If(l.Address <> "", l.Address, l.SubAddress))
            anchor(0, 0).Value = shown
            Return New IHyperlink(l)
        End Function
    End Class

    Public Class IHyperlink
        Private ReadOnly _link As LinkData
        Friend Sub New(link As LinkData)
            _link = link
        End Sub
        Public ReadOnly Property Address As String
            Get
                Return _link.Address
            End Get
        End Property
        Public ReadOnly Property ScreenTip As String
            Get
                Return _link.ScreenTip
            End Get
        End Property
        Public ReadOnly Property TextToDisplay As String
            Get
                Return _link.TextToDisplay
            End Get
        End Property
    End Class
End Namespace
