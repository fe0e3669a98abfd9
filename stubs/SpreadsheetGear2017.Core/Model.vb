' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Core): the data the workbook model keeps (cells, styles, rules) and A1 addresses.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SpreadsheetGear
    ''' <summary>A block of cells, rows and columns 0-based and inclusive.</summary>
    Friend Structure Rect
        Public R1, C1, R2, C2 As Integer
        Public Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2) : Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
        End Sub
        Public ReadOnly Property Rows As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property
        Public ReadOnly Property Cols As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property
        Public ReadOnly Property EntireRows As Boolean
            Get
                Return C1 = 0 AndAlso C2 = A1.MaxCol
            End Get
        End Property
        Public ReadOnly Property EntireCols As Boolean
            Get
                Return R1 = 0 AndAlso R2 = A1.MaxRow
            End Get
        End Property
        Public Function Contains(r As Integer, c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function
        Public Function Intersect(o As Rect) As Rect?
            Dim x As New Rect With {.R1 = Math.Max(R1, o.R1), .C1 = Math.Max(C1, o.C1), .R2 = Math.Min(R2, o.R2), .C2 = Math.Min(C2, o.C2)}
            If x.R1 > x.R2 OrElse x.C1 > x.C2 Then Return Nothing
            Return x
        End Function
        ''' <summary>This block less another: up to four blocks.</summary>
        Public Function Minus(o As Rect) As List(Of Rect)
            Dim res As New List(Of Rect)
            Dim x = Intersect(o)
            If Not x.HasValue Then res.Add(Me) : Return res
            Dim i = x.Value
            If i.R1 > R1 Then res.Add(New Rect(R1, C1, i.R1 - 1, C2))
            If i.R2 < R2 Then res.Add(New Rect(i.R2 + 1, C1, R2, C2))
            If i.C1 > C1 Then res.Add(New Rect(i.R1, C1, i.R2, i.C1 - 1))
            If i.C2 < C2 Then res.Add(New Rect(i.R1, i.C2 + 1, i.R2, C2))
            Return res
        End Function
        Public Function Offset(dr As Integer, dc As Integer) As Rect
            Return New Rect With {.R1 = R1 + dr, .C1 = C1 + dc, .R2 = R2 + dr, .C2 = C2 + dc}
        End Function
    End Structure

    ''' <summary>A1 addresses and the references inside formulas.</summary>
    Friend Module A1
        Public Const MaxRow As Integer = 1048575
        Public Const MaxCol As Integer = 16383

        Public Function ColName(c As Integer) As String
            Return NPOI.SS.Util.CellReference.ConvertNumToColString(c)
        End Function

        Public Function ColIndex(s As String) As Integer
            Return NPOI.SS.Util.CellReference.ConvertColStringToIndex(s)
        End Function

        Public Function Address(r As Rect) As String
            If r.EntireRows Then Return "$" & (r.R1 + 1) & ":$" & (r.R2 + 1)
            If r.EntireCols Then Return "$" & ColName(r.C1) & ":$" & ColName(r.C2)
            Dim a = "$" & ColName(r.C1) & "$" & (r.R1 + 1)
            If r.R1 = r.R2 AndAlso r.C1 = r.C2 Then Return a
            Return a & ":$" & ColName(r.C2) & "$" & (r.R2 + 1)
        End Function

        Public Function QuoteSheet(name As String) As String
            If Regex.IsMatch(name, "^[\p{L}_][\p{L}\p{N}_.]*$") AndAlso Not Regex.IsMatch(name, "^[A-Za-z]{1,3}\d+$") Then Return name
            Return "'" & name.Replace("'", "''") & "'"
        End Function

        Public Function UnquoteSheet(s As String) As String
            If s.StartsWith("'") AndAlso s.EndsWith("'") AndAlso s.Length >= 2 Then Return s.Substring(1, s.Length - 2).Replace("''", "'")
            Return s
        End Function

        Private ReadOnly CellPart As New Regex("^\$?([A-Za-z]{1,3})\$?(\d+)$")
        Private ReadOnly RowPart As New Regex("^\$?(\d+)$")
        Private ReadOnly ColPart As New Regex("^\$?([A-Za-z]{1,3})$")

        ''' <summary>Splits "Sheet!A1:B2" into its sheet (Nothing when absent) and the blocks it names.</summary>
        Public Function ParseRef(text As String, ByRef sheet As String) As List(Of Rect)
            sheet = Nothing
            Dim s = text.Trim()
            If s.StartsWith("=") Then s = s.Substring(1).Trim()
            Dim bang = s.LastIndexOf("!"c)
            If bang > 0 Then sheet = UnquoteSheet(s.Substring(0, bang)) : s = s.Substring(bang + 1)
            Dim res As New List(Of Rect)
            For Each area In s.Split(","c)
                Dim p = area.Trim().Split(":"c)
                If p.Length = 1 Then
                    Dim m = CellPart.Match(p(0))
                    If Not m.Success Then Return Nothing
                    Dim r = CInt(Math.Min(CLng(m.Groups(2).Value), Integer.MaxValue)) - 1, c = ColIndex(m.Groups(1).Value)
                    If r < 0 OrElse r > MaxRow OrElse c > MaxCol Then Return Nothing
                    res.Add(New Rect(r, c, r, c))
                ElseIf p.Length = 2 Then
                    Dim a = CellPart.Match(p(0)), b = CellPart.Match(p(1))
                    If a.Success AndAlso b.Success Then
                        Dim r1 = CInt(Math.Min(CLng(a.Groups(2).Value), Integer.MaxValue)) - 1, r2 = CInt(Math.Min(CLng(b.Groups(2).Value), Integer.MaxValue)) - 1
                        Dim c1 = ColIndex(a.Groups(1).Value), c2 = ColIndex(b.Groups(1).Value)
                        If r1 < 0 OrElse r2 < 0 OrElse r1 > MaxRow OrElse r2 > MaxRow OrElse c1 > MaxCol OrElse c2 > MaxCol Then Return Nothing
                        res.Add(New Rect(r1, c1, r2, c2))
                    ElseIf RowPart.IsMatch(p(0)) AndAlso RowPart.IsMatch(p(1)) Then
                        Dim r1 = CInt(RowPart.Match(p(0)).Groups(1).Value) - 1, r2 = CInt(RowPart.Match(p(1)).Groups(1).Value) - 1
                        If r1 < 0 OrElse r2 < 0 Then Return Nothing
                        res.Add(New Rect(r1, 0, r2, MaxCol))
                    ElseIf ColPart.IsMatch(p(0)) AndAlso ColPart.IsMatch(p(1)) Then
                        res.Add(New Rect(0, ColIndex(ColPart.Match(p(0)).Groups(1).Value), MaxRow, ColIndex(ColPart.Match(p(1)).Groups(1).Value)))
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Next
            Return res
        End Function

        ''' <summary>One cell or block reference found in a formula.</summary>
        Friend Class RefToken
            Public Sheet As String
            Public R1, C1, R2, C2 As Integer
            Public AbsR1, AbsC1, AbsR2, AbsC2, IsArea As Boolean
            Public Overrides Function ToString() As String
                Dim s = If(Sheet Is Nothing, "", QuoteSheet(Sheet) & "!")
                s &= If(AbsC1, "$", "") & ColName(C1) & If(AbsR1, "$", "") & (R1 + 1)
                If IsArea Then s &= ":" & If(AbsC2, "$", "") & ColName(C2) & If(AbsR2, "$", "") & (R2 + 1)
                Return s
            End Function
        End Class

        Private ReadOnly RefRx As New Regex("(?<![\p{L}\p{N}_.$'!""])(?:('(?:[^']|'')+'|[\p{L}_][\p{L}\p{N}_.]*)!)?(\$?)([A-Za-z]{1,3})(\$?)(\d{1,7})(?::(\$?)([A-Za-z]{1,3})(\$?)(\d{1,7}))?(?![\p{L}\p{N}_(!])")

        ''' <summary>Rewrites every cell reference outside string literals; the function returns the new text, or Nothing to keep it.</summary>
        Public Function MapRefs(formula As String, fn As Func(Of RefToken, String)) As String
            If String.IsNullOrEmpty(formula) Then Return formula
            Dim sb As New StringBuilder
            Dim parts = formula.Split(""""c)
            For i = 0 To parts.Length - 1
                If i > 0 Then sb.Append(""""c)
                If i Mod 2 = 1 Then sb.Append(parts(i)) : Continue For
                sb.Append(RefRx.Replace(parts(i),
                    Function(m As Match)
                        Dim t As New RefToken With {.AbsC1 = m.Groups(2).Value <> "", .C1 = ColIndex(m.Groups(3).Value), .AbsR1 = m.Groups(4).Value <> "", .R1 = CInt(m.Groups(5).Value) - 1}
                        If m.Groups(1).Success Then t.Sheet = UnquoteSheet(m.Groups(1).Value)
                        If m.Groups(7).Success Then
                            t.IsArea = True : t.AbsC2 = m.Groups(6).Value <> "" : t.C2 = ColIndex(m.Groups(7).Value) : t.AbsR2 = m.Groups(8).Value <> "" : t.R2 = CInt(m.Groups(9).Value) - 1
                        Else
                            t.C2 = t.C1 : t.R2 = t.R1
                        End If
                        If t.C1 > MaxCol OrElse t.C2 > MaxCol OrElse t.R1 > MaxRow OrElse t.R2 > MaxRow OrElse t.R1 < 0 OrElse t.R2 < 0 Then Return m.Value
                        Dim s = fn(t)
                        Return If(s, m.Value)
                    End Function))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The formula as written for a cell moved by (dr, dc): relative references follow.</summary>
        Public Function OffsetFormula(formula As String, dr As Integer, dc As Integer) As String
            If dr = 0 AndAlso dc = 0 Then Return formula
            Return MapRefs(formula,
                Function(t)
                    If Not t.AbsR1 Then t.R1 += dr
                    If Not t.AbsC1 Then t.C1 += dc
                    If Not t.AbsR2 Then t.R2 += dr
                    If Not t.AbsC2 Then t.C2 += dc
                    If t.R1 < 0 OrElse t.C1 < 0 OrElse t.R2 < 0 OrElse t.C2 < 0 OrElse t.R1 > MaxRow OrElse t.R2 > MaxRow OrElse t.C1 > MaxCol OrElse t.C2 > MaxCol Then Return "#REF!"
                    Return t.ToString()
                End Function)
        End Function

        ''' <summary>Moves row numbers after rows were inserted (n &gt; 0 at r0) or deleted (n &lt; 0: rows r0 .. r0-n-1) in columns c1..c2 of one sheet.</summary>
        Public Function ShiftRow(r As Integer, r0 As Integer, n As Integer, isEnd As Boolean) As Integer
            If n > 0 Then Return If(r >= r0, r + n, r)
            Dim last = r0 - n - 1
            If r > last Then Return r + n
            If r >= r0 Then Return If(isEnd, r0 - 1, r0)
            Return r
        End Function

        Public Function ShiftRefs(formula As String, onSheet As Boolean, sheetName As String, r0 As Integer, n As Integer, c1 As Integer, c2 As Integer) As String
            Return MapRefs(formula,
                Function(t)
                    Dim mine = If(t.Sheet Is Nothing, onSheet, String.Equals(t.Sheet, sheetName, StringComparison.OrdinalIgnoreCase))
                    If Not mine OrElse t.C1 < c1 OrElse t.C2 > c2 Then Return Nothing
                    Dim a = ShiftRow(t.R1, r0, n, False), b = ShiftRow(t.R2, r0, n, True)
                    If b < a OrElse (Not t.IsArea AndAlso n < 0 AndAlso t.R1 >= r0 AndAlso t.R1 <= r0 - n - 1) Then Return "#REF!"
                    t.R1 = a : t.R2 = b
                    If t.R2 > MaxRow Then Return "#REF!"
                    Return t.ToString()
                End Function)
        End Function

        ''' <summary>Moves column letters after columns were inserted (n &gt; 0 at c0) or deleted (n &lt; 0: columns c0 .. c0-n-1) in rows r1..r2 of one sheet.</summary>
        Public Function ShiftColRefs(formula As String, onSheet As Boolean, sheetName As String, c0 As Integer, n As Integer, r1 As Integer, r2 As Integer) As String
            Return MapRefs(formula,
                Function(t)
                    Dim mine = If(t.Sheet Is Nothing, onSheet, String.Equals(t.Sheet, sheetName, StringComparison.OrdinalIgnoreCase))
                    If Not mine OrElse t.R1 < r1 OrElse t.R2 > r2 Then Return Nothing
                    Dim a = ShiftRow(t.C1, c0, n, False), b = ShiftRow(t.C2, c0, n, True)
                    If b < a OrElse (Not t.IsArea AndAlso n < 0 AndAlso t.C1 >= c0 AndAlso t.C1 <= c0 - n - 1) OrElse b > MaxCol Then Return "#REF!"
                    t.C1 = a : t.C2 = b
                    Return t.ToString()
                End Function)
        End Function
    End Module

    ''' <summary>The formatting of a cell, row, column or the workbook default; shared by reference, copied before a change.</summary>
    Friend NotInheritable Class StyleDesc
        Public NumberFormat As String = "General"
        Public FontName As String = "Arial"
        Public FontSize As Double = 10
        Public Bold, Italic, Strike, Shadow As Boolean
        Public Underline As Byte
        Public TypeOffset As Short
        Public FontColor As Integer = &HFF000000
        Public Pattern As Integer
        Public FillColor As Integer = &HFFFFFFFF
        ' Borders by side: 0 left, 1 top, 2 right, 3 bottom, 4 diagonal down, 5 diagonal up.
        Public BorderLines(5) As LineStyle
        Public BorderWeights() As BorderWeight = Enumerable.Repeat(BorderWeight.Thin, 6).ToArray()
        Public BorderColors() As Integer = {&HFF000000, &HFF000000, &HFF000000, &HFF000000, &HFF000000, &HFF000000}
        Public HAlign As Integer
        Public VAlign As Integer = 2
        Public Wrap As Boolean
        Public Rotation As Integer
        Public Locked As Boolean = True
        Public Hidden As Boolean

        Public Function Clone() As StyleDesc
            Dim s = DirectCast(MemberwiseClone(), StyleDesc)
            s.BorderLines = CType(BorderLines.Clone(), LineStyle())
            s.BorderWeights = CType(BorderWeights.Clone(), BorderWeight())
            s.BorderColors = CType(BorderColors.Clone(), Integer())
            Return s
        End Function

        Public Function Key() As String
            Return String.Join("|", NumberFormat, FontName, FontSize, Bold, Italic, Strike, Underline, TypeOffset, FontColor, Pattern, FillColor,
                               String.Join(",", BorderLines), String.Join(",", BorderWeights), String.Join(",", BorderColors), HAlign, VAlign, Wrap, Rotation, Locked, Hidden)
        End Function
    End Class

    Friend NotInheritable Class CellError
        Public ReadOnly Text As String
        Public Sub New(text As String)
            Me.Text = text
        End Sub
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Friend NotInheritable Class Cell
        ''' <summary>Double, String, Boolean or CellError; for a formula cell, the last calculated result.</summary>
        Public Value As Object
        ''' <summary>Without the leading "="; Nothing for a constant.</summary>
        Public Formula As String
        Public Style As StyleDesc
        ''' <summary>The cell's comment (note) text; Nothing when it has none.</summary>
        Public Comment As String
        Public Function Copy() As Cell
            Return DirectCast(MemberwiseClone(), Cell)
        End Function
    End Class

    Friend NotInheritable Class ValidationRule
        Public Regions As New List(Of Rect)
        Public Type As ValidationType
        Public AlertStyle As ValidationAlertStyle
        Public [Operator] As ValidationOperator
        Public Formula1 As String = ""
        Public Formula2 As String = ""
        Public IgnoreBlank As Boolean = True
        Public InCellDropdown As Boolean = True
        Public ShowInput As Boolean = True
        Public ShowError As Boolean = True
        Public InputTitle As String = ""
        Public InputMessage As String = ""
        Public ErrorTitle As String = ""
        Public ErrorMessage As String = ""
    End Class

    Friend NotInheritable Class FormatRule
        Public Regions As New List(Of Rect)
        Public Type As FormatConditionType
        Public [Operator] As FormatConditionOperator
        Public Formula1 As String = ""
        Public Formula2 As String = ""
        ''' <summary>Only the font (bold, italic, colour) and the fill are used.</summary>
        Public Style As New StyleDesc
    End Class

    Friend NotInheritable Class LinkData
        Public Area As Rect
        Public Address As String = ""
        Public SubAddress As String = ""
        Public ScreenTip As String = ""
        Public TextToDisplay As String = ""
    End Class
End Namespace
