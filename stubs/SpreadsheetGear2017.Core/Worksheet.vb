' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Core): IWorksheet, the grid of one sheet kept as data (cells, sizes, merges, rules, shapes).
Namespace SpreadsheetGear
    Public Class IWorksheet
        Inherits ISheet
        Friend ReadOnly CellMap As New Dictionary(Of Long, Cell)
        Friend ReadOnly RowHeights As New Dictionary(Of Integer, Double)
        ''' <summary>Column widths in characters.</summary>
        Friend ReadOnly ColWidths As New Dictionary(Of Integer, Double)
        Friend ReadOnly RowStyles As New Dictionary(Of Integer, StyleDesc)
        Friend ReadOnly ColStyles As New Dictionary(Of Integer, StyleDesc)
        Friend SheetStyle As StyleDesc
        Friend ReadOnly HiddenRows As New HashSet(Of Integer)
        Friend ReadOnly HiddenCols As New HashSet(Of Integer)
        Friend ReadOnly Merges As New List(Of Rect)
        Friend ReadOnly Validations As New List(Of ValidationRule)
        Friend ReadOnly FormatRules As New List(Of FormatRule)
        Friend ReadOnly Links As New List(Of LinkData)
        Friend ReadOnly ShapeList As New List(Of Shapes.IShape)
        Friend DefaultRowHeight As Double = 12.75
        Friend DefaultColWidth As Double = 8.43
        Friend Selection As New Rect(0, 0, 0, 0)
        Friend FilterArea As Rect?
        Friend Password As String
        ''' <summary>Frozen top rows and left columns.</summary>
        Friend Freeze As (Rows As Integer, Cols As Integer)

        Friend Sub New(wb As IWorkbook, name As String)
            MyBase.New(wb, name)
            PageSetup = New IPageSetup
            WindowInfo = New IWorksheetWindowInfo(Me)
            Shapes = New Shapes.IShapes(Me)
            AutoFilter = New IAutoFilter(Me)
        End Sub
        Public ReadOnly Property PageSetup As IPageSetup
        Public ReadOnly Property WindowInfo As IWorksheetWindowInfo
        Public ReadOnly Property Shapes As Shapes.IShapes
        Public ReadOnly Property AutoFilter As IAutoFilter
        Public ReadOnly Property AutoFilterMode As Boolean
            Get
                Return FilterArea.HasValue
            End Get
        End Property
        Public ReadOnly Property Cells As IRange
            Get
                Return New IRange(Me, New Rect(0, 0, A1.MaxRow, A1.MaxCol))
            End Get
        End Property
        Public ReadOnly Property Range As IRange
            Get
                Return Cells
            End Get
        End Property
        ''' <summary>From the first to the last cell that holds a value or a format (A1 on an empty sheet).</summary>
        Public ReadOnly Property UsedRange As IRange
            Get
                If CellMap.Count = 0 Then Return New IRange(Me, New Rect(0, 0, 0, 0))
                Dim r1 = Integer.MaxValue, c1 = Integer.MaxValue, r2 = 0, c2 = 0
                For Each k In CellMap.Keys
                    Dim r = CInt(k \ 16384), c = CInt(k Mod 16384)
                    r1 = Math.Min(r1, r) : r2 = Math.Max(r2, r) : c1 = Math.Min(c1, c) : c2 = Math.Max(c2, c)
                Next
                Return New IRange(Me, New Rect(r1, c1, r2, c2))
            End Get
        End Property
        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return Password IsNot Nothing
            End Get
        End Property
        ''' <summary>Protection is kept as data: like the real engine, code may still change locked cells.</summary>
        Public Sub Protect(password As String)
            Me.Password = If(password, "")
        End Sub
        Public Sub Unprotect(password As String)
            If Me.Password Is Nothing OrElse Me.Password = "" OrElse Me.Password = If(password, "") Then Me.Password = Nothing Else Throw New InvalidOperationException("The password you supplied is not correct.")
        End Sub
        ''' <summary>The value of a formula on this sheet (NPOI calculates it), or Nothing when the formula is not valid.</summary>
        Public Function EvaluateValue(formula As String) As Object
            Return NpoiIO.Evaluate(Me, formula)
        End Function
        ''' <summary>Saves the whole workbook this sheet belongs to.</summary>
        Public Function SaveToMemory(fileFormat As FileFormat) As Byte()
            Return Book.SaveToMemory(fileFormat)
        End Function

        Friend Shared Function Key(r As Integer, c As Integer) As Long
            Return CLng(r) * 16384 + c
        End Function
        Friend Function GetCell(r As Integer, c As Integer) As Cell
            Dim x As Cell = Nothing
            CellMap.TryGetValue(Key(r, c), x)
            Return x
        End Function
        Friend Function MakeCell(r As Integer, c As Integer) As Cell
            Dim k = Key(r, c)
            Dim x As Cell = Nothing
            If Not CellMap.TryGetValue(k, x) Then x = New Cell : CellMap(k) = x
            Return x
        End Function
        ''' <summary>Drops a cell that keeps neither a value, a formula, a format nor a comment.</summary>
        Friend Sub Tidy(r As Integer, c As Integer)
            Dim x = GetCell(r, c)
            If x IsNot Nothing AndAlso x.Value Is Nothing AndAlso x.Formula Is Nothing AndAlso x.Style Is Nothing AndAlso x.Comment Is Nothing Then CellMap.Remove(Key(r, c))
        End Sub
        Friend Function BaseStyle(r As Integer, c As Integer) As StyleDesc
            Dim s As StyleDesc = Nothing
            If RowStyles.TryGetValue(r, s) OrElse ColStyles.TryGetValue(c, s) Then Return s
            Return If(SheetStyle, Book.DefaultStyle)
        End Function
        Friend Function StyleAt(r As Integer, c As Integer) As StyleDesc
            Dim x = GetCell(r, c)
            If x IsNot Nothing AndAlso x.Style IsNot Nothing Then Return x.Style
            Return BaseStyle(r, c)
        End Function
        ''' <summary>The cells of a block that exist, in row order.</summary>
        Friend Function CellsIn(a As Rect) As List(Of KeyValuePair(Of Long, Cell))
            If CLng(a.Rows) * a.Cols <= CellMap.Count Then
                Dim res As New List(Of KeyValuePair(Of Long, Cell))
                Dim x As Cell = Nothing
                For i = a.R1 To a.R2
                    For j = a.C1 To a.C2
                        If CellMap.TryGetValue(Key(i, j), x) Then res.Add(New KeyValuePair(Of Long, Cell)(Key(i, j), x))
                    Next
                Next
                Return res
            End If
            Return CellMap.Where(Function(kv) a.Contains(CInt(kv.Key \ 16384), CInt(kv.Key Mod 16384))).OrderBy(Function(kv) kv.Key).ToList()
        End Function
        Friend Function MergeAt(r As Integer, c As Integer) As Rect?
            For Each m In Merges
                If m.Contains(r, c) Then Return m
            Next
            Return Nothing
        End Function

        Friend Function ColWidth(c As Integer) As Double
            Dim w As Double
            Return If(ColWidths.TryGetValue(c, w), w, DefaultColWidth)
        End Function
        ''' <summary>Width in points: characters of 7 pixels plus 5 pixels of padding, at 96 pixels per inch.</summary>
        Friend Function ColPoints(c As Integer) As Double
            If HiddenCols.Contains(c) Then Return 0
            Dim w = ColWidth(c)
            Return If(w <= 0, 0, Math.Truncate(w * 7 + 5) * 0.75)
        End Function
        Friend Function RowPoints(r As Integer) As Double
            If HiddenRows.Contains(r) Then Return 0
            Dim h As Double
            Return If(RowHeights.TryGetValue(r, h), h, DefaultRowHeight)
        End Function
        Friend Function ColsPoints(c1 As Integer, c2 As Integer) As Double
            If c2 < c1 Then Return 0
            Dim def = Math.Truncate(DefaultColWidth * 7 + 5) * 0.75
            Dim total = (c2 - c1 + 1) * def
            For Each c In ColWidths.Keys.Union(HiddenCols)
                If c >= c1 AndAlso c <= c2 Then total += ColPoints(c) - def
            Next
            Return total
        End Function
        Friend Function RowsPoints(r1 As Integer, r2 As Integer) As Double
            If r2 < r1 Then Return 0
            Dim total = (r2 - r1 + 1) * DefaultRowHeight
            For Each r In RowHeights.Keys.Union(HiddenRows)
                If r >= r1 AndAlso r <= r2 Then total += RowPoints(r) - DefaultRowHeight
            Next
            Return total
        End Function

        Private Shared Function ShiftRect(x As Rect, r0 As Integer, n As Integer, c1 As Integer, c2 As Integer) As Rect?
            If x.C1 < c1 OrElse x.C2 > c2 Then Return x
            Dim a = A1.ShiftRow(x.R1, r0, n, False), b = A1.ShiftRow(x.R2, r0, n, True)
            If b < a OrElse a > A1.MaxRow Then Return Nothing
            Return New Rect With {.R1 = a, .C1 = x.C1, .R2 = Math.Min(b, A1.MaxRow), .C2 = x.C2}
        End Function
        Private Shared Sub ShiftKeys(Of T)(d As Dictionary(Of Integer, T), r0 As Integer, n As Integer)
            Dim moved = d.Where(Function(kv) kv.Key >= r0).ToList()
            For Each kv In moved
                d.Remove(kv.Key)
            Next
            For Each kv In moved
                If n < 0 AndAlso kv.Key < r0 - n Then Continue For
                If kv.Key + n <= A1.MaxRow Then d(kv.Key + n) = kv.Value
            Next
        End Sub

        ''' <summary>Inserts n rows at r0 (n &gt; 0) or deletes the rows r0 .. r0-n-1 (n &lt; 0), moving the cells of columns c1..c2 below them;
        ''' formulas, names, merges, rules, links and shapes follow.</summary>
        Friend Sub ShiftRows(r0 As Integer, n As Integer, c1 As Integer, c2 As Integer)
            Dim entire = c1 = 0 AndAlso c2 = A1.MaxCol
            Dim moved = CellMap.Where(Function(kv) kv.Key \ 16384 >= r0 AndAlso kv.Key Mod 16384 >= c1 AndAlso kv.Key Mod 16384 <= c2).ToList()
            For Each kv In moved
                CellMap.Remove(kv.Key)
            Next
            For Each kv In moved
                Dim r = CInt(kv.Key \ 16384)
                If n < 0 AndAlso r < r0 - n Then Continue For
                If r + n <= A1.MaxRow Then CellMap(Key(r + n, CInt(kv.Key Mod 16384))) = kv.Value
            Next
            If entire Then
                Dim top = RowsPoints(0, r0 - 1)
                Dim delta = If(n > 0, n * DefaultRowHeight, -RowsPoints(r0, r0 - n - 1))
                For Each s In ShapeList
                    If s.Placement <> SpreadsheetGear.Shapes.Placement.FreeFloating AndAlso s.Top >= top Then s.Top = Math.Max(top, s.Top + delta)
                Next
                ShiftKeys(RowHeights, r0, n)
                ShiftKeys(RowStyles, r0, n)
                Dim hidden = HiddenRows.ToDictionary(Function(r) r, Function(r) True)
                ShiftKeys(hidden, r0, n)
                HiddenRows.Clear()
                HiddenRows.UnionWith(hidden.Keys)
            End If
            ShiftAreas(Function(x) ShiftRect(x, r0, n, c1, c2))
            Dim myName = Name
            Book.RewriteFormulas(Function(f, ws) A1.ShiftRefs(f, ws Is Me, myName, r0, n, c1, c2))
        End Sub

        ''' <summary>Inserts n columns at c0 (n &gt; 0) or deletes the columns c0 .. c0-n-1 (n &lt; 0), moving the cells of rows r1..r2 right of them,
        ''' as ShiftRows moves rows.</summary>
        Friend Sub ShiftCols(c0 As Integer, n As Integer, r1 As Integer, r2 As Integer)
            Dim moved = CellMap.Where(Function(kv) kv.Key Mod 16384 >= c0 AndAlso kv.Key \ 16384 >= r1 AndAlso kv.Key \ 16384 <= r2).ToList()
            For Each kv In moved
                CellMap.Remove(kv.Key)
            Next
            For Each kv In moved
                Dim c = CInt(kv.Key Mod 16384)
                If n < 0 AndAlso c < c0 - n Then Continue For
                If c + n <= A1.MaxCol Then CellMap(Key(CInt(kv.Key \ 16384), c + n)) = kv.Value
            Next
            If r1 = 0 AndAlso r2 = A1.MaxRow Then
                Dim left = ColsPoints(0, c0 - 1)
                Dim delta = If(n > 0, n * Math.Truncate(DefaultColWidth * 7 + 5) * 0.75, -ColsPoints(c0, c0 - n - 1))
                For Each s In ShapeList
                    If s.Placement <> SpreadsheetGear.Shapes.Placement.FreeFloating AndAlso s.Left >= left Then s.Left = Math.Max(left, s.Left + delta)
                Next
                ShiftKeys(ColWidths, c0, n)
                ShiftKeys(ColStyles, c0, n)
                Dim hidden = HiddenCols.ToDictionary(Function(c) c, Function(c) True)
                ShiftKeys(hidden, c0, n)
                HiddenCols.Clear()
                HiddenCols.UnionWith(hidden.Keys)
            End If
            ShiftAreas(Function(x)
                           If x.R1 < r1 OrElse x.R2 > r2 Then Return x
                           Dim a = A1.ShiftRow(x.C1, c0, n, False), b = A1.ShiftRow(x.C2, c0, n, True)
                           If b < a OrElse a > A1.MaxCol Then Return Nothing
                           Return New Rect With {.R1 = x.R1, .C1 = a, .R2 = x.R2, .C2 = Math.Min(b, A1.MaxCol)}
                       End Function)
            Dim myName = Name
            Book.RewriteFormulas(Function(f, ws) A1.ShiftColRefs(f, ws Is Me, myName, c0, n, r1, r2))
        End Sub

        ''' <summary>Moves or drops the merges, rules, links and filter area of the sheet as shift moves a block (Nothing: gone).</summary>
        Private Sub ShiftAreas(shift As Func(Of Rect, Rect?))
            Dim shiftAll = Function(list As List(Of Rect)) As List(Of Rect)
                               Return list.Select(shift).Where(Function(x) x.HasValue).Select(Function(x) x.Value).ToList()
                           End Function
            Dim kept = shiftAll(Merges)
            Merges.Clear() : Merges.AddRange(kept)
            For Each v In Validations
                Dim regions = shiftAll(v.Regions)
                v.Regions.Clear() : v.Regions.AddRange(regions)
            Next
            Validations.RemoveAll(Function(v) v.Regions.Count = 0)
            For Each f In FormatRules
                Dim regions = shiftAll(f.Regions)
                f.Regions.Clear() : f.Regions.AddRange(regions)
            Next
            FormatRules.RemoveAll(Function(f) f.Regions.Count = 0)
            For Each l In Links.ToArray()
                Dim x = shift(l.Area)
                If x.HasValue Then l.Area = x.Value Else Links.Remove(l)
            Next
            If FilterArea.HasValue Then FilterArea = shift(FilterArea.Value)
        End Sub
    End Class
End Namespace
