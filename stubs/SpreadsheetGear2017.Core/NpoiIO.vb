' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Core): reading and writing .xls/.xlsx bytes and calculating formulas, handed on to NPOI.
' What NPOI cannot hold (shapes and form controls, charts' source cells, screen tips, the font shadow flag) travels in a very hidden sheet of the saved file.
' A file saved with a password is encrypted: NPOI 2.7 makes the parts of .xlsx/.xlsm standard encryption but writes neither format's encrypted data, so that is done here.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports NH = NPOI.HSSF.UserModel
Imports NS = NPOI.SS.UserModel
Imports NU = NPOI.SS.Util
Imports NX = NPOI.XSSF.UserModel
Imports NC = NPOI.POIFS.Crypt

Namespace SpreadsheetGear
    Friend Module NpoiIO
        Private Const ExtraSheet As String = "_StandInData"

#Region "Formatting and colours"
        ''' <summary>A value as shown with a number format.</summary>
        Public Function FormatValue(v As Object, numberFormat As String, culture As CultureInfo) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            Dim sections = If(numberFormat, "General").Split(";"c)
            If TypeOf v Is Double Then
                Try
                    ' NPOI's DataFormatter drops General's leading zero (".5"); its CellFormat shows 0.5 as a spreadsheet does.
                    If sections.Length = 1 AndAlso sections(0).Equals("General", StringComparison.OrdinalIgnoreCase) Then Return NPOI.SS.Format.CellFormat.GetInstance("General").Apply(CDbl(v)).Text
                    Return New NS.DataFormatter(culture).FormatRawCellContents(CDbl(v), 164, numberFormat)
                Catch
                    Return CDbl(v).ToString(culture)
                End Try
            End If
            If sections.Length >= 4 Then Return sections(3).Replace("@", v.ToString()).Replace("""", "")
            Return v.ToString()
        End Function

        Private Function StandardPalette() As Dictionary(Of Integer, Integer)
            Static map As Dictionary(Of Integer, Integer)
            If map Is Nothing Then
                map = New Dictionary(Of Integer, Integer)
                Dim hash = NPOI.HSSF.Util.HSSFColor.GetIndexHash()
                For i = 8 To 63
                    If hash.ContainsKey(i) Then
                        Dim t = hash(i).GetTriplet()
                        map(i - 7) = &HFF000000 Or (CInt(t(0)) << 16) Or (CInt(t(1)) << 8) Or t(2)
                    End If
                Next
            End If
            Return map
        End Function
        ''' <summary>Colour of a ColorIndex (1 to 56) in the standard palette.</summary>
        Public Function PaletteColor(index As Integer) As Integer
            Dim c As Integer
            Return If(StandardPalette().TryGetValue(index, c), c, &HFFFFFFFF)
        End Function
        Public Function PaletteIndex(argb As Integer) As Integer
            For Each kv In StandardPalette()
                If (kv.Value And &HFFFFFF) = (argb And &HFFFFFF) Then Return kv.Key
            Next
            Return -1
        End Function

        Private Function Argb(rgb As Byte()) As Integer?
            If rgb Is Nothing OrElse rgb.Length < 3 Then Return Nothing
            Dim o = rgb.Length - 3
            Return &HFF000000 Or (CInt(rgb(o)) << 16) Or (CInt(rgb(o + 1)) << 8) Or rgb(o + 2)
        End Function
        Private Function Rgb(argb As Integer) As Byte()
            Return {CByte((argb >> 16) And 255), CByte((argb >> 8) And 255), CByte(argb And 255)}
        End Function

        ''' <summary>Colours of one workbook being read or written.</summary>
        Private Class Colors
            Private ReadOnly _wb As NS.IWorkbook
            Private ReadOnly _map As New Dictionary(Of Integer, Short)
            Private _next As Short = 8
            Public Sub New(wb As NS.IWorkbook)
                _wb = wb
            End Sub
            Public ReadOnly Property Hssf As NH.HSSFWorkbook
                Get
                    Return TryCast(_wb, NH.HSSFWorkbook)
                End Get
            End Property
            Public Function Read(index As Short, c As NS.IColor, def As Integer) As Integer
                Dim x = TryCast(c, NX.XSSFColor)
                If x IsNot Nothing Then Return If(Argb(x.RGB), def)
                If Hssf IsNot Nothing AndAlso index <> 64 AndAlso index <> &H7FFF Then
                    Dim h = Hssf.GetCustomPalette().GetColor(index)
                    If h IsNot Nothing Then Return If(Argb(h.GetTriplet()), def)
                End If
                Return def
            End Function
            ''' <summary>For .xls: a palette slot holding exactly this colour while slots last.</summary>
            Public Function Index(argb As Integer) As Short
                Dim key = argb And &HFFFFFF
                Dim i As Short
                If _map.TryGetValue(key, i) Then Return i
                Dim c = Rgb(argb)
                Dim pal = Hssf.GetCustomPalette()
                If _next <= 63 Then
                    pal.SetColorAtIndex(_next, c(0), c(1), c(2))
                    i = _next : _next += 1S
                Else
                    i = pal.FindSimilarColor(c(0), c(1), c(2)).Indexed
                End If
                _map(key) = i
                Return i
            End Function
            Public Function Xssf(argb As Integer) As NX.XSSFColor
                Return New NX.XSSFColor(Rgb(argb))
            End Function
        End Class

        Private ReadOnly Borders As (Style As NS.BorderStyle, Line As LineStyle, Weight As BorderWeight)() = {
            (NS.BorderStyle.None, LineStyle.None, BorderWeight.Thin), (NS.BorderStyle.Hair, LineStyle.Continuous, BorderWeight.Hairline),
            (NS.BorderStyle.Thin, LineStyle.Continuous, BorderWeight.Thin), (NS.BorderStyle.Medium, LineStyle.Continuous, BorderWeight.Medium),
            (NS.BorderStyle.Thick, LineStyle.Continuous, BorderWeight.Thick), (NS.BorderStyle.Double, LineStyle.Double, BorderWeight.Thick),
            (NS.BorderStyle.Dashed, LineStyle.Dash, BorderWeight.Thin), (NS.BorderStyle.MediumDashed, LineStyle.Dash, BorderWeight.Medium),
            (NS.BorderStyle.Dotted, LineStyle.Dot, BorderWeight.Thin), (NS.BorderStyle.DashDot, LineStyle.DashDot, BorderWeight.Thin),
            (NS.BorderStyle.MediumDashDot, LineStyle.DashDot, BorderWeight.Medium), (NS.BorderStyle.DashDotDot, LineStyle.DashDotDot, BorderWeight.Thin),
            (NS.BorderStyle.MediumDashDotDot, LineStyle.DashDotDot, BorderWeight.Medium)}
        Private Function ToBorder(line As LineStyle, weight As BorderWeight) As NS.BorderStyle
            If line = LineStyle.None Then Return NS.BorderStyle.None
            If line = LineStyle.Double Then Return NS.BorderStyle.Double
            For Each b In Borders
                If b.Line = line AndAlso b.Weight = weight Then Return b.Style
            Next
            Return Borders.First(Function(b) b.Line = line).Style
        End Function
        Private Sub FromBorder(s As NS.BorderStyle, d As StyleDesc, side As Integer)
            For Each b In Borders
                If b.Style = s Then d.BorderLines(side) = b.Line : d.BorderWeights(side) = b.Weight : Return
            Next
            d.BorderLines(side) = LineStyle.Continuous
        End Sub
#End Region

#Region "Styles"
        Private Function ReadStyle(wb As NS.IWorkbook, st As NS.ICellStyle, col As Colors) As StyleDesc
            Dim d As New StyleDesc
            d.NumberFormat = If(st.GetDataFormatString(), "General")
            Dim f = st.GetFont(wb)
            d.FontName = f.FontName : d.FontSize = f.FontHeightInPoints : d.Bold = f.IsBold : d.Italic = f.IsItalic : d.Strike = f.IsStrikeout
            d.Underline = CByte(f.Underline) : d.TypeOffset = CShort(f.TypeOffset)
            Dim xf = TryCast(f, NX.XSSFFont)
            d.FontColor = col.Read(f.Color, If(xf Is Nothing, Nothing, xf.GetXSSFColor()), &HFF000000)
            d.Pattern = CInt(st.FillPattern)
            d.FillColor = col.Read(st.FillForegroundColor, st.FillForegroundColorColor, &HFFFFFFFF)
            Dim xs = TryCast(st, NX.XSSFCellStyle)
            Dim sides = {(st.BorderLeft, st.LeftBorderColor, NX.Extensions.BorderSide.LEFT), (st.BorderTop, st.TopBorderColor, NX.Extensions.BorderSide.TOP),
                         (st.BorderRight, st.RightBorderColor, NX.Extensions.BorderSide.RIGHT), (st.BorderBottom, st.BottomBorderColor, NX.Extensions.BorderSide.BOTTOM)}
            For i = 0 To 3
                FromBorder(sides(i).Item1, d, i)
                d.BorderColors(i) = col.Read(sides(i).Item2, If(xs Is Nothing, Nothing, xs.GetBorderColor(sides(i).Item3)), &HFF000000)
            Next
            If st.BorderDiagonal <> NS.BorderDiagonal.None Then
                For Each i In {4, 5}
                    If st.BorderDiagonal = NS.BorderDiagonal.Both OrElse st.BorderDiagonal = If(i = 4, NS.BorderDiagonal.Backward, NS.BorderDiagonal.Forward) Then
                        FromBorder(st.BorderDiagonalLineStyle, d, i)
                        d.BorderColors(i) = col.Read(st.BorderDiagonalColor, Nothing, &HFF000000)
                    End If
                Next
            End If
            d.HAlign = CInt(st.Alignment) : d.VAlign = CInt(st.VerticalAlignment) : d.Wrap = st.WrapText
            d.Rotation = st.Rotation : d.Locked = st.IsLocked : d.Hidden = st.IsHidden
            Return d
        End Function

        Private Function MakeStyle(wb As NS.IWorkbook, d As StyleDesc, col As Colors, fmt As NS.IDataFormat) As NS.ICellStyle
            Dim st = wb.CreateCellStyle()
            Dim f = wb.CreateFont()
            f.FontName = d.FontName : f.FontHeightInPoints = d.FontSize : f.IsBold = d.Bold : f.IsItalic = d.Italic : f.IsStrikeout = d.Strike
            f.Underline = CType(d.Underline, NS.FontUnderlineType) : f.TypeOffset = CType(d.TypeOffset, NS.FontSuperScript)
            If col.Hssf IsNot Nothing Then f.Color = col.Index(d.FontColor) Else DirectCast(f, NX.XSSFFont).SetColor(col.Xssf(d.FontColor))
            st.SetFont(f)
            st.DataFormat = fmt.GetFormat(If(d.NumberFormat, "General"))
            st.FillPattern = CType(d.Pattern, NS.FillPattern)
            If d.Pattern <> 0 Then
                If col.Hssf IsNot Nothing Then st.FillForegroundColor = col.Index(d.FillColor) Else DirectCast(st, NX.XSSFCellStyle).SetFillForegroundColor(col.Xssf(d.FillColor))
            End If
            st.BorderLeft = ToBorder(d.BorderLines(0), d.BorderWeights(0)) : st.BorderTop = ToBorder(d.BorderLines(1), d.BorderWeights(1))
            st.BorderRight = ToBorder(d.BorderLines(2), d.BorderWeights(2)) : st.BorderBottom = ToBorder(d.BorderLines(3), d.BorderWeights(3))
            Dim sides = {NX.Extensions.BorderSide.LEFT, NX.Extensions.BorderSide.TOP, NX.Extensions.BorderSide.RIGHT, NX.Extensions.BorderSide.BOTTOM}
            For i = 0 To 3
                If d.BorderLines(i) = LineStyle.None Then Continue For
                If col.Hssf IsNot Nothing Then
                    Dim idx = col.Index(d.BorderColors(i))
                    Select Case i
                        Case 0 : st.LeftBorderColor = idx
                        Case 1 : st.TopBorderColor = idx
                        Case 2 : st.RightBorderColor = idx
                        Case 3 : st.BottomBorderColor = idx
                    End Select
                Else
                    DirectCast(st, NX.XSSFCellStyle).SetBorderColor(sides(i), col.Xssf(d.BorderColors(i)))
                End If
            Next
            Dim down = d.BorderLines(4) <> LineStyle.None, up = d.BorderLines(5) <> LineStyle.None
            If down OrElse up Then
                st.BorderDiagonal = If(down AndAlso up, NS.BorderDiagonal.Both, If(down, NS.BorderDiagonal.Backward, NS.BorderDiagonal.Forward))
                Dim i = If(down, 4, 5)
                st.BorderDiagonalLineStyle = ToBorder(d.BorderLines(i), d.BorderWeights(i))
                If col.Hssf IsNot Nothing Then st.BorderDiagonalColor = col.Index(d.BorderColors(i))
            End If
            st.Alignment = CType(d.HAlign, NS.HorizontalAlignment) : st.VerticalAlignment = CType(d.VAlign, NS.VerticalAlignment) : st.WrapText = d.Wrap
            st.Rotation = CShort(d.Rotation) : st.IsLocked = d.Locked : st.IsHidden = d.Hidden
            Return st
        End Function
#End Region

#Region "Reading"
        ''' <summary>Fills an empty workbook from .xls or .xlsx bytes.</summary>
        Public Sub Load(book As IWorkbook, bytes As Byte())
            Dim wb As NS.IWorkbook
            Using ms As New MemoryStream(bytes)
                wb = NS.WorkbookFactory.Create(ms)
            End Using
            Dim col As New Colors(wb)
            Dim styles As New Dictionary(Of Short, StyleDesc)
            Dim defIndex = If(col.Hssf IsNot Nothing, 15S, 0S)
            book.DefaultStyle = ReadStyle(wb, wb.GetCellStyleAt(defIndex), col)
            styles(defIndex) = Nothing
            Dim styleOf = Function(st As NS.ICellStyle) As StyleDesc
                              If st Is Nothing Then Return Nothing
                              Dim d As StyleDesc = Nothing
                              If Not styles.TryGetValue(st.Index, d) Then d = ReadStyle(wb, st, col) : styles(st.Index) = d
                              Return d
                          End Function
            Dim extra As XElement = Nothing
            For i = 0 To wb.NumberOfSheets - 1
                Dim sh = wb.GetSheetAt(i)
                If sh.SheetName = ExtraSheet Then
                    Dim text = String.Concat(Enumerable.Range(0, sh.LastRowNum + 1).Select(Function(r) If(sh.GetRow(r)?.GetCell(0)?.StringCellValue, "")))
                    Try
                        extra = XElement.Parse(text)
                    Catch
                    End Try
                    Continue For
                End If
                Dim ws As New IWorksheet(book, sh.SheetName)
                book.SheetList.Add(ws)
                ws.Visible = If(wb.IsSheetVeryHidden(i), SheetVisibility.VeryHidden, If(wb.IsSheetHidden(i), SheetVisibility.Hidden, SheetVisibility.Visible))
                ReadSheet(wb, sh, ws, styleOf, col)
                ws.WindowInfo.DisplayGridlines = sh.DisplayGridlines : ws.WindowInfo.DisplayHeadings = sh.DisplayRowColHeadings
                ws.WindowInfo.DisplayZeros = sh.DisplayZeros : ws.WindowInfo.DisplayOutline = sh.DisplayGuts
                If i = wb.ActiveSheetIndex Then book.ActiveIndex = book.SheetList.Count - 1
                Dim area = wb.GetPrintArea(i)
                If Not String.IsNullOrEmpty(area) Then ws.PageSetup.PrintArea = area.Substring(area.IndexOf("!"c) + 1)
            Next
            If book.SheetList.Count = 0 Then book.Worksheets.Add()
            For i = 0 To wb.NumberOfNames - 1
                Dim n = wb.GetNameAt(i)
                If n.NameName.EndsWith("_FilterDatabase") AndAlso n.SheetIndex >= 0 Then
                    Dim fs = book.FindSheet(wb.GetSheetName(n.SheetIndex)), sheetName As String = Nothing
                    Dim area = A1.ParseRef(n.RefersToFormula, sheetName)
                    If fs IsNot Nothing AndAlso area IsNot Nothing AndAlso area.Count > 0 Then fs.FilterArea = area(0)
                End If
                If n.IsFunctionName OrElse n.NameName.StartsWith("_") OrElse n.NameName.StartsWith("Print_", StringComparison.OrdinalIgnoreCase) Then Continue For
                Try
                    book.Names.Add(n.NameName, "=" & n.RefersToFormula)
                Catch
                End Try
            Next
            If extra IsNot Nothing Then ReadExtra(book, extra)
            Dim w = Window(wb)
            If w IsNot Nothing Then book.WindowInfo.DisplayWorkbookTabs = w(0) : book.WindowInfo.DisplayHorizontalScrollBar = w(1) : book.WindowInfo.DisplayVerticalScrollBar = w(2)
            book.Dirty = book.SheetList.Any(Function(s) s.CellMap.Values.Any(Function(c) c.Formula IsNot Nothing))
            book.Saved()
        End Sub

        Private Sub ReadSheet(wb As NS.IWorkbook, sh As NS.ISheet, ws As IWorksheet, styleOf As Func(Of NS.ICellStyle, StyleDesc), col As Colors)
            ws.DefaultRowHeight = sh.DefaultRowHeightInPoints
            Dim dcw = CDbl(sh.DefaultColumnWidth)
            ws.DefaultColWidth = If(dcw = Math.Floor(dcw), dcw + 0.43, dcw)
            Dim maxCol = 255
            Dim rows = sh.GetRowEnumerator()
            While rows.MoveNext()
                Dim row = DirectCast(rows.Current, NS.IRow)
                Dim r = row.RowNum
                If row.ZeroHeight Then ws.HiddenRows.Add(r)
                If Math.Abs(row.HeightInPoints - ws.DefaultRowHeight) > 0.01 Then ws.RowHeights(r) = row.HeightInPoints
                If row.IsFormatted AndAlso row.RowStyle IsNot Nothing Then ws.RowStyles(r) = If(styleOf(row.RowStyle), ws.Book.DefaultStyle)
                For Each c In row.Cells
                    maxCol = Math.Max(maxCol, c.ColumnIndex)
                    Dim x As New Cell With {.Style = styleOf(c.CellStyle)}
                    Dim kind = c.CellType
                    If kind = NS.CellType.Formula Then x.Formula = c.CellFormula : kind = c.CachedFormulaResultType
                    Select Case kind
                        Case NS.CellType.Numeric : x.Value = c.NumericCellValue
                        Case NS.CellType.String : x.Value = If(c.StringCellValue = "", Nothing, c.StringCellValue)
                        Case NS.CellType.Boolean : x.Value = c.BooleanCellValue
                        Case NS.CellType.Error : x.Value = New CellError(NS.FormulaError.ForInt(c.ErrorCellValue).String)
                    End Select
                    If c.CellComment IsNot Nothing Then x.Comment = c.CellComment.String.String
                    If x.Value IsNot Nothing OrElse x.Formula IsNot Nothing OrElse x.Style IsNot Nothing OrElse x.Comment IsNot Nothing Then ws.CellMap(IWorksheet.Key(r, c.ColumnIndex)) = x
                Next
            End While
            For c = 0 To Math.Min(maxCol, A1.MaxCol)
                Dim w = sh.GetColumnWidth(c) / 256.0
                If Math.Abs(w - sh.DefaultColumnWidth) > 0.01 AndAlso Math.Abs(w - ws.DefaultColWidth) > 0.01 Then ws.ColWidths(c) = w
                If sh.IsColumnHidden(c) Then ws.HiddenCols.Add(c)
                Dim cs = sh.GetColumnStyle(c)
                If cs IsNot Nothing AndAlso styleOf(cs) IsNot Nothing Then ws.ColStyles(c) = styleOf(cs)
            Next
            For i = 0 To sh.NumMergedRegions - 1
                Dim m = sh.GetMergedRegion(i)
                ws.Merges.Add(New Rect(m.FirstRow, m.FirstColumn, m.LastRow, m.LastColumn))
            Next
            For Each dv In sh.GetDataValidations()
                Dim c = dv.ValidationConstraint
                Dim v As New ValidationRule With {.Type = CType(c.GetValidationType(), ValidationType), .Operator = CType(c.Operator, ValidationOperator), .AlertStyle = CType(dv.ErrorStyle, ValidationAlertStyle),
                    .IgnoreBlank = dv.EmptyCellAllowed, .ShowError = dv.ShowErrorBox, .ShowInput = dv.ShowPromptBox, .InCellDropdown = Not dv.SuppressDropDownArrow,
                    .ErrorTitle = If(dv.ErrorBoxTitle, ""), .ErrorMessage = If(dv.ErrorBoxText, ""), .InputTitle = If(dv.PromptBoxTitle, ""), .InputMessage = If(dv.PromptBoxText, "")}
                v.Formula1 = If(c.ExplicitListValues IsNot Nothing, String.Join(",", c.ExplicitListValues), Limit(c.Formula1, TryCast(c, NH.DVConstraint)?.Value1))
                v.Formula2 = Limit(c.Formula2, TryCast(c, NH.DVConstraint)?.Value2)
                For Each a In dv.Regions.CellRangeAddresses
                    v.Regions.Add(New Rect(a.FirstRow, a.FirstColumn, a.LastRow, a.LastColumn))
                Next
                ws.Validations.Add(v)
            Next
            Dim cf = sh.SheetConditionalFormatting
            For i = 0 To cf.NumConditionalFormattings - 1
                Dim fmt = cf.GetConditionalFormattingAt(i)
                For k = 0 To fmt.NumberOfRules - 1
                    Dim rule = fmt.GetRule(k)
                    Dim isValue = rule.ConditionType Is NS.ConditionType.CellValueIs
                    If Not isValue AndAlso rule.ConditionType IsNot NS.ConditionType.Formula Then Continue For
                    Dim f As New FormatRule With {.Type = If(isValue, FormatConditionType.CellValue, FormatConditionType.Expression), .Operator = CType(rule.ComparisonOperation, FormatConditionOperator),
                        .Formula1 = If(rule.Formula1, ""), .Formula2 = If(rule.Formula2, "")}
                    If rule.FontFormatting IsNot Nothing Then
                        f.Style.Bold = rule.FontFormatting.IsBold : f.Style.Italic = rule.FontFormatting.IsItalic
                        f.Style.FontColor = col.Read(rule.FontFormatting.FontColorIndex, rule.FontFormatting.FontColor, &HFF000000)
                    End If
                    If rule.PatternFormatting IsNot Nothing AndAlso rule.PatternFormatting.FillPattern <> NS.FillPattern.NoFill Then
                        f.Style.Pattern = 1
                        f.Style.FillColor = col.Read(rule.PatternFormatting.FillBackgroundColor, rule.PatternFormatting.FillBackgroundColorColor, &HFFFFFFFF)
                    End If
                    For Each a In fmt.GetFormattingRanges()
                        f.Regions.Add(New Rect(a.FirstRow, a.FirstColumn, a.LastRow, a.LastColumn))
                    Next
                    ws.FormatRules.Add(f)
                Next
            Next
            For Each h In sh.GetHyperlinkList()
                Dim x = TryCast(h, NX.XSSFHyperlink)
                ws.Links.Add(New LinkData With {.Area = New Rect(h.FirstRow, h.FirstColumn, h.LastRow, h.LastColumn), .Address = If(h.Address, ""),
                             .TextToDisplay = If(h.Label, ""), .ScreenTip = If(x Is Nothing, "", If(x.Tooltip, ""))})
            Next
            Dim ps = sh.PrintSetup, pg = ws.PageSetup
            pg.Orientation = If(ps.Landscape, PageOrientation.Landscape, PageOrientation.Portrait)
            pg.PaperSize = CType(ps.PaperSize, PaperSize)
            pg.BlackAndWhite = ps.NoColor
            If sh.FitToPage Then pg.FitToPagesWide = CInt(ps.FitWidth) : pg.FitToPagesTall = CInt(ps.FitHeight) Else pg.Zoom = CInt(ps.Scale)
            pg.LeftMargin = sh.GetMargin(NS.MarginType.LeftMargin) * 72 : pg.RightMargin = sh.GetMargin(NS.MarginType.RightMargin) * 72
            pg.TopMargin = sh.GetMargin(NS.MarginType.TopMargin) * 72 : pg.BottomMargin = sh.GetMargin(NS.MarginType.BottomMargin) * 72
            pg.HeaderMargin = ps.HeaderMargin * 72 : pg.FooterMargin = ps.FooterMargin * 72
            pg.CenterHorizontally = sh.HorizontallyCenter : pg.CenterVertically = sh.VerticallyCenter
            pg.PrintGridlines = sh.IsPrintGridlines : pg.PrintHeadings = sh.IsPrintRowAndColumnHeadings
            If sh.RepeatingRows IsNot Nothing Then pg.PrintTitleRows = "$" & (sh.RepeatingRows.FirstRow + 1) & ":$" & (sh.RepeatingRows.LastRow + 1)
            If sh.RepeatingColumns IsNot Nothing Then pg.PrintTitleColumns = "$" & A1.ColName(sh.RepeatingColumns.FirstColumn) & ":$" & A1.ColName(sh.RepeatingColumns.LastColumn)
            If sh.Protect Then ws.Password = ""
            Dim pane = sh.PaneInformation
            If pane IsNot Nothing AndAlso pane.IsFreezePane() Then ws.Freeze = (CInt(pane.HorizontalSplitPosition), CInt(pane.VerticalSplitPosition))
            ReadPictures(sh, ws)
        End Sub

        ''' <summary>A validation limit as set: a number as it is (.xls keeps numbers as values, not formulas), anything else as a formula.</summary>
        Private Function Limit(formula As String, value As Double?) As String
            Dim d As Double
            If formula = "" Then Return If(value.HasValue AndAlso Not Double.IsNaN(value.Value), value.Value.ToString("R", CultureInfo.InvariantCulture), "")
            Return If(Double.TryParse(formula, NumberStyles.Float, CultureInfo.InvariantCulture, d), formula, "=" & formula)
        End Function

        ''' <summary>Pictures of a file written elsewhere (files of this stand-in bring theirs in the extra sheet).</summary>
        Private Sub ReadPictures(sh As NS.ISheet, ws As IWorksheet)
            Try
                Dim pos = Function(c As Integer, dx As Double, r As Integer, dy As Double) (X:=ws.ColsPoints(0, c - 1) + dx, Y:=ws.RowsPoints(0, r - 1) + dy)
                Dim hp = TryCast(sh.DrawingPatriarch, NH.HSSFPatriarch)
                If hp IsNot Nothing Then
                    For Each p In hp.Children.OfType(Of NH.HSSFPicture)()
                        Dim a = DirectCast(p.Anchor, NH.HSSFClientAnchor)
                        Dim p1 = pos(a.Col1, a.Dx1 / 1024.0 * ws.ColPoints(a.Col1), a.Row1, a.Dy1 / 256.0 * ws.RowPoints(a.Row1))
                        Dim p2 = pos(a.Col2, a.Dx2 / 1024.0 * ws.ColPoints(a.Col2), a.Row2, a.Dy2 / 256.0 * ws.RowPoints(a.Row2))
                        ws.Shapes.AddPicture(p.PictureData.Data, p1.X, p1.Y, p2.X - p1.X, p2.Y - p1.Y)
                    Next
                End If
                Dim xd = TryCast(sh, NX.XSSFSheet)?.GetDrawingPatriarch()
                If xd IsNot Nothing Then
                    For Each p In xd.GetShapes().OfType(Of NX.XSSFPicture)()
                        Dim a = p.ClientAnchor
                        Dim p1 = pos(a.Col1, a.Dx1 / 12700.0, a.Row1, a.Dy1 / 12700.0), p2 = pos(a.Col2, a.Dx2 / 12700.0, a.Row2, a.Dy2 / 12700.0)
                        ws.Shapes.AddPicture(p.PictureData.Data, p1.X, p1.Y, p2.X - p1.X, p2.Y - p1.Y)
                    Next
                End If
            Catch
            End Try
        End Sub

        Private Sub ReadExtra(book As IWorkbook, extra As XElement)
            For Each s In extra.Elements("sheet")
                Dim ws = book.FindSheet(CStr(s.@name))
                If ws Is Nothing Then Continue For
                ws.ShapeList.Clear()
                For Each e In s.Elements("shape")
                    Dim sh = ws.Shapes.Add(CType(CInt(e.@type), Shapes.ShapeType), "", CDbl(e.@left), CDbl(e.@top), CDbl(e.@width), CDbl(e.@height))
                    sh.Name = e.@name : sh.AutoShapeType = CType(CInt(e.@auto), Shapes.AutoShapeType) : sh.FormControlType = CType(CInt(e.@control), Shapes.FormControlType)
                    sh.Placement = CType(CInt(e.@placement), Shapes.Placement) : sh.PrintObject = CBool(e.@print) : sh.Locked = CBool(e.@locked) : sh.Visible = CBool(e.@visible)
                    sh.Fill.ForeColor.RGB = Color.FromArgb(CInt(e.@fill)) : sh.Fill.Visible = CBool(e.@fillVisible) : sh.Line.Visible = CBool(e.@line)
                    sh.TextFrame.Characters.Text = e.@text : sh.TextFrame.LockText = CBool(e.@lockText)
                    sh.ControlFormat.LinkedCell = e.@linked : sh.ControlFormat.Value = CDbl(e.@value)
                    Dim t = sh.TextStyle
                    t.FontName = e.@font : t.FontSize = CDbl(e.@size) : t.Bold = CBool(e.@bold) : t.Italic = CBool(e.@italic) : t.FontColor = CInt(e.@color)
                    If e.@picture IsNot Nothing Then sh.PictureData = Convert.FromBase64String(e.@picture)
                    sh.ChartSource = e.@source
                Next
                ws.Links.Clear()
                For Each e In s.Elements("link")
                    ws.Links.Add(New LinkData With {.Area = New Rect(CInt(e.@r1), CInt(e.@c1), CInt(e.@r2), CInt(e.@c2)), .Address = e.@address, .SubAddress = e.@sub, .ScreenTip = e.@tip, .TextToDisplay = e.@text})
                Next
                For Each e In s.Elements("shadow")
                    Dim r = CInt(e.@r), c = CInt(e.@c)
                    Dim x = ws.MakeCell(r, c)
                    x.Style = If(x.Style, ws.BaseStyle(r, c)).Clone()
                    x.Style.Shadow = True
                Next
            Next
        End Sub
#End Region

#Region "Writing"
        ''' <summary>The workbook as .xls (Excel8) or .xlsx/.xlsm bytes; with a password, encrypted.</summary>
        Public Function Save(book As IWorkbook, format As FileFormat, Optional password As String = Nothing) As Byte()
            Dim wb As NS.IWorkbook = If(format = FileFormat.Excel8, New NH.HSSFWorkbook(), If(format = FileFormat.OpenXMLWorkbookMacroEnabled, New NX.XSSFWorkbook(NX.XSSFWorkbookType.XLSM), New NX.XSSFWorkbook()))
            Write(book, wb, True)
            Using ms As New MemoryStream
                wb.Write(ms)
                If String.IsNullOrEmpty(password) Then Return ms.ToArray()
                Return If(format = FileFormat.Excel8, EncryptXls(ms.ToArray(), password), Encrypt(ms.ToArray(), password))
            End Using
        End Function

        ''' <summary>
        ''' .xlsx/.xlsm bytes in the password container (ECMA-376 standard encryption, AES-128): NPOI
        ''' makes the key, the password verifier and the container's parts; the package itself is
        ''' encrypted here, as NPOI 2.7 has no writer for it.
        ''' </summary>
        Private Function Encrypt(package As Byte(), password As String) As Byte()
            Dim info As New NC.EncryptionInfo(NC.EncryptionMode.Standard)
            info.Encryptor.ConfirmPassword(password)
            Dim fs As New NPOI.POIFS.FileSystem.POIFSFileSystem()
            NC.DataSpaceMapUtils.AddDefaultDataSpace(fs.Root)
            NC.DataSpaceMapUtils.CreateEncryptionEntry(fs.Root, "EncryptionInfo", New InfoRecord With {.Info = info})
            Dim data(((package.Length + 15) \ 16) * 16 - 1) As Byte
            Array.Copy(package, data, package.Length)
            Using aes = Security.Cryptography.Aes.Create(), body As New MemoryStream
                aes.Mode = Security.Cryptography.CipherMode.ECB : aes.Padding = Security.Cryptography.PaddingMode.None
                aes.Key = info.Encryptor.GetSecretKey().GetEncoded()
                body.Write(BitConverter.GetBytes(CLng(package.Length)), 0, 8)
                Dim enc = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
                body.Write(enc, 0, enc.Length)
                body.Position = 0
                fs.CreateDocument(body, "EncryptedPackage")
            End Using
            Using ms As New MemoryStream
                fs.WriteFileSystem(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' .xls bytes that open with the password only (BIFF8 RC4 encryption): a FILEPASS record after
        ''' the first BOF, the stream positions that the records after it hold moved on by its length
        ''' (BOUNDSHEET, INDEX, EXTSST), and the records' data encrypted with the RC4 key stream, which
        ''' runs on over what stays plain: the record headers, BOF, FILEPASS and the other records
        ''' never encrypted, and a BOUNDSHEET's position. (NPOI 2.7 neither writes nor reads it.)
        ''' </summary>
        Private Function EncryptXls(bytes As Byte(), password As String) As Byte()
            Dim fs As New NPOI.POIFS.FileSystem.POIFSFileSystem(New MemoryStream(bytes))
            Dim src As Byte()
            Using d = fs.CreateDocumentInputStream("Workbook"), ms As New MemoryStream
                d.CopyTo(ms) : src = ms.ToArray()
            End Using
            Dim salt(15) As Byte, verifier(15) As Byte, hash As Byte(), digest(4) As Byte
            Using rnd = Security.Cryptography.RandomNumberGenerator.Create()
                rnd.GetBytes(salt) : rnd.GetBytes(verifier)
            End Using
            Using md5 = Security.Cryptography.MD5.Create()
                Dim h0 = md5.ComputeHash(Text.Encoding.Unicode.GetBytes(password)).Take(5).Concat(salt).ToArray()
                Array.Copy(md5.ComputeHash(Enumerable.Repeat(h0, 16).SelectMany(Function(x) x).ToArray()), digest, 5)
                hash = md5.ComputeHash(verifier)
            End Using
            Dim vks As New XlsKeyStream(digest)
            For i = 0 To 31
                If i < 16 Then verifier(i) = verifier(i) Xor vks.NextByte() Else hash(i - 16) = hash(i - 16) Xor vks.NextByte()
            Next
            Dim filePass = {CByte(1), CByte(0), CByte(1), CByte(0), CByte(1), CByte(0)}.Concat(salt).Concat(verifier).Concat(hash).ToArray()
            Const Shift = 4 + 54
            Dim plainRecords = {&H809, &H2F, &HE1, &H194, &H195, &H196, &H138}
            Dim out As New MemoryStream
            Dim ks As New XlsKeyStream(digest)
            Dim put = Sub(sid As Integer, data As Byte())
                          out.Write(BitConverter.GetBytes(CUShort(sid)), 0, 2) : out.Write(BitConverter.GetBytes(CUShort(data.Length)), 0, 2)
                          For i = 0 To 3
                              ks.NextByte()
                          Next
                          For i = 0 To data.Length - 1
                              Dim k = ks.NextByte()
                              If Not plainRecords.Contains(sid) AndAlso (sid <> &H85 OrElse i >= 4) Then data(i) = data(i) Xor k
                          Next
                          out.Write(data, 0, data.Length)
                      End Sub
            Dim move = Sub(data As Byte(), at As Integer)
                           Dim v = BitConverter.ToInt32(data, at)
                           If v <> 0 Then Array.Copy(BitConverter.GetBytes(v + Shift), 0, data, at, 4)
                       End Sub
            Dim pos = 0, first = True
            While pos + 4 <= src.Length
                Dim sid = BitConverter.ToUInt16(src, pos), size = BitConverter.ToUInt16(src, pos + 2)
                Dim data(size - 1) As Byte
                Array.Copy(src, pos + 4, data, 0, size)
                pos += 4 + size
                Select Case sid
                    Case &H85 : move(data, 0)
                    Case &H20B
                        For at = 12 To size - 4 Step 4
                            move(data, at)
                        Next
                    Case &HFF
                        For at = 2 To size - 8 Step 8
                            move(data, at)
                        Next
                End Select
                put(sid, data)
                If first Then put(&H2F, filePass) : first = False
            End While
            fs.Root.GetEntry("Workbook").Delete()
            out.Position = 0
            fs.CreateDocument(out, "Workbook")
            Using ms As New MemoryStream
                fs.WriteFileSystem(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>The BIFF8 RC4 key stream: a new RC4 key for each 1024 bytes of the stream, the MD5 of the password's digest and the block's number.</summary>
        Private NotInheritable Class XlsKeyStream
            Private ReadOnly Digest As Byte()
            Private ReadOnly S(255) As Byte
            Private I, J, Pos As Integer, Block As Integer = -1
            Public Sub New(digest As Byte())
                Me.Digest = digest
            End Sub
            Public Function NextByte() As Byte
                If Pos \ 1024 <> Block Then
                    Block = Pos \ 1024
                    Dim key As Byte()
                    Using md5 = Security.Cryptography.MD5.Create()
                        key = md5.ComputeHash(Digest.Concat(BitConverter.GetBytes(Block)).ToArray())
                    End Using
                    For k = 0 To 255
                        S(k) = CByte(k)
                    Next
                    J = 0
                    For k = 0 To 255
                        J = (J + S(k) + key(k Mod 16)) And 255
                        Dim t = S(k) : S(k) = S(J) : S(J) = t
                    Next
                    I = 0 : J = 0
                End If
                Pos += 1
                I = (I + 1) And 255 : J = (J + S(I)) And 255
                Dim u = S(I) : S(I) = S(J) : S(J) = u
                Return S((CInt(S(I)) + S(J)) And 255)
            End Function
        End Class

        ''' <summary>The EncryptionInfo stream: version, flags, then NPOI's header and verifier.</summary>
        Private NotInheritable Class InfoRecord
            Implements NC.Standard.EncryptionRecord
            Public Info As NC.EncryptionInfo
            Public Sub Write(bos As NPOI.Util.LittleEndianByteArrayOutputStream) Implements NC.Standard.EncryptionRecord.Write
                bos.WriteShort(Info.VersionMajor) : bos.WriteShort(Info.VersionMinor) : bos.WriteInt(Info.EncryptionFlags)
                DirectCast(Info.Header, NC.Standard.StandardEncryptionHeader).Write(bos)
                DirectCast(Info.Verifier, NC.Standard.StandardEncryptionVerifier).Write(bos)
            End Sub
        End Class

        ''' <summary>The workbook window's sheet tabs and scroll bars as the file keeps them (.xls WINDOW1, .xlsx bookView); Nothing when it has none.</summary>
        Private Function Window(wb As NS.IWorkbook) As Boolean()
            Dim h = TryCast(wb, NH.HSSFWorkbook)
            If h IsNot Nothing Then Return {h.Workbook.WindowOne.DisplayTabs, h.Workbook.WindowOne.DisplayHorizontalScrollbar, h.Workbook.WindowOne.DisplayVerticalScrollbar}
            Dim v = DirectCast(wb, NX.XSSFWorkbook).GetCTWorkbook().bookViews?.workbookView?.FirstOrDefault()
            If v Is Nothing Then Return Nothing
            Return {v.showSheetTabs, v.showHorizontalScroll, v.showVerticalScroll}
        End Function
        Private Sub SetWindow(wb As NS.IWorkbook, wi As IWorkbookWindowInfo)
            Dim h = TryCast(wb, NH.HSSFWorkbook)
            If h IsNot Nothing Then
                h.Workbook.WindowOne.DisplayTabs = wi.DisplayWorkbookTabs : h.Workbook.WindowOne.DisplayHorizontalScrollbar = wi.DisplayHorizontalScrollBar : h.Workbook.WindowOne.DisplayVerticalScrollbar = wi.DisplayVerticalScrollBar
            Else
                Dim v = DirectCast(wb, NX.XSSFWorkbook).GetCTWorkbook().bookViews?.workbookView?.FirstOrDefault()
                If v Is Nothing Then Return
                v.showSheetTabs = wi.DisplayWorkbookTabs : v.showHorizontalScroll = wi.DisplayHorizontalScrollBar : v.showVerticalScroll = wi.DisplayVerticalScrollBar
            End If
        End Sub

        ''' <summary>Writes the model into an empty NPOI workbook; full writes formats, rules and shapes too, else only values, formulas and names (for calculation).</summary>
        Private Function Write(book As IWorkbook, wb As NS.IWorkbook, full As Boolean) As Dictionary(Of IWorksheet, NS.ISheet)
            Dim map As New Dictionary(Of IWorksheet, NS.ISheet)
            Dim lastRow = wb.SpreadsheetVersion.LastRowIndex, lastCol = wb.SpreadsheetVersion.LastColumnIndex
            For Each ws In book.SheetList
                map(ws) = wb.CreateSheet(ws.Name)
            Next
            For Each n In book.NameList
                Try
                    Dim nm = wb.CreateName()
                    nm.NameName = n.Name
                    nm.RefersToFormula = n.RefersTo.Substring(1)
                Catch
                End Try
            Next
            Dim col As New Colors(wb)
            Dim fmt = wb.CreateDataFormat()
            Dim styles As New Dictionary(Of String, NS.ICellStyle)
            Dim styleFor = Function(d As StyleDesc) As NS.ICellStyle
                               Dim k = d.Key()
                               Dim st As NS.ICellStyle = Nothing
                               If Not styles.TryGetValue(k, st) Then st = MakeStyle(wb, d, col, fmt) : styles(k) = st
                               Return st
                           End Function
            Dim extra As New XElement("standIn")
            For Each ws In book.SheetList
                Dim sh = map(ws)
                Dim sheetData As New XElement("sheet", New XAttribute("name", ws.Name))
                For Each kv In ws.CellMap
                    Dim r = CInt(kv.Key \ 16384), c = CInt(kv.Key Mod 16384)
                    If r > lastRow OrElse c > lastCol Then Continue For
                    Dim x = kv.Value
                    Dim cell = If(sh.GetRow(r), sh.CreateRow(r)).CreateCell(c)
                    WriteCell(cell, x, full)
                    If full Then
                        Dim st = ws.StyleAt(r, c)
                        cell.CellStyle = styleFor(st)
                        If st.Shadow Then sheetData.Add(New XElement("shadow", New XAttribute("r", r), New XAttribute("c", c)))
                    End If
                Next
                If full Then
                    WriteSheet(wb, sh, ws, styleFor, col)
                    WriteComments(wb, sh, ws, lastRow, lastCol)
                    For Each s In ws.ShapeList
                        Dim t = s.TextStyle
                        Dim e As New XElement("shape", New XAttribute("name", s.Name), New XAttribute("type", CInt(s.Type)), New XAttribute("auto", CInt(s.AutoShapeType)), New XAttribute("control", CInt(s.FormControlType)),
                            New XAttribute("left", s.Left), New XAttribute("top", s.Top), New XAttribute("width", s.Width), New XAttribute("height", s.Height),
                            New XAttribute("placement", CInt(s.Placement)), New XAttribute("print", s.PrintObject), New XAttribute("locked", s.Locked), New XAttribute("visible", s.Visible),
                            New XAttribute("fill", s.Fill.ForeColor.RGB.ToArgb()), New XAttribute("fillVisible", s.Fill.Visible), New XAttribute("line", s.Line.Visible),
                            New XAttribute("text", s.TextFrame.Characters.Text), New XAttribute("lockText", s.TextFrame.LockText),
                            New XAttribute("linked", s.ControlFormat.LinkedCell), New XAttribute("value", s.ControlFormat.Value),
                            New XAttribute("font", t.FontName), New XAttribute("size", t.FontSize), New XAttribute("bold", t.Bold), New XAttribute("italic", t.Italic), New XAttribute("color", t.FontColor))
                        If s.PictureData IsNot Nothing Then e.Add(New XAttribute("picture", Convert.ToBase64String(s.PictureData)))
                        If s.ChartSource IsNot Nothing Then e.Add(New XAttribute("source", s.ChartSource))
                        sheetData.Add(e)
                    Next
                    For Each l In ws.Links
                        sheetData.Add(New XElement("link", New XAttribute("r1", l.Area.R1), New XAttribute("c1", l.Area.C1), New XAttribute("r2", l.Area.R2), New XAttribute("c2", l.Area.C2),
                            New XAttribute("address", l.Address), New XAttribute("sub", l.SubAddress), New XAttribute("tip", l.ScreenTip), New XAttribute("text", l.TextToDisplay)))
                    Next
                    extra.Add(sheetData)
                End If
            Next
            If full Then
                For i = 0 To book.SheetList.Count - 1
                    Dim ws = book.SheetList(i)
                    Dim sh = map(ws)
                    sh.DisplayGridlines = ws.WindowInfo.DisplayGridlines : sh.DisplayRowColHeadings = ws.WindowInfo.DisplayHeadings
                    sh.DisplayZeros = ws.WindowInfo.DisplayZeros : sh.DisplayGuts = ws.WindowInfo.DisplayOutline
                    If ws.Visible <> SheetVisibility.Visible Then wb.SetSheetHidden(i, If(ws.Visible = SheetVisibility.VeryHidden, NS.SheetState.VeryHidden, NS.SheetState.Hidden))
                    If ws.PageSetup.PrintArea <> "" Then
                        Try
                            wb.SetPrintArea(i, ws.PageSetup.PrintArea.Replace("$", ""))
                        Catch
                        End Try
                    End If
                Next
                wb.SetActiveSheet(Math.Min(book.ActiveIndex, book.SheetList.Count - 1))
                wb.SetSelectedTab(Math.Min(book.ActiveIndex, book.SheetList.Count - 1))
                SetWindow(wb, book.WindowInfo)
                Dim data = extra.ToString(SaveOptions.DisableFormatting)
                Dim xs = wb.CreateSheet(ExtraSheet)
                For i = 0 To (data.Length - 1) \ 30000
                    xs.CreateRow(i).CreateCell(0).SetCellValue(data.Substring(i * 30000, Math.Min(30000, data.Length - i * 30000)))
                Next
                wb.SetSheetHidden(wb.NumberOfSheets - 1, NS.SheetState.VeryHidden)
            End If
            Return map
        End Function

        Private Sub WriteCell(cell As NS.ICell, x As Cell, full As Boolean)
            If x.Formula IsNot Nothing Then
                Try
                    cell.SetCellFormula(x.Formula)
                    ' The last result goes in as the cached value, for programs that do not recalculate.
                    If full AndAlso TypeOf x.Value Is Double Then cell.SetCellValue(CDbl(x.Value))
                    If full AndAlso TypeOf x.Value Is String Then cell.SetCellValue(CStr(x.Value))
                    If full AndAlso TypeOf x.Value Is Boolean Then cell.SetCellValue(CBool(x.Value))
                Catch
                    cell.SetCellValue("=" & x.Formula)
                End Try
            ElseIf TypeOf x.Value Is Double Then
                cell.SetCellValue(CDbl(x.Value))
            ElseIf TypeOf x.Value Is Boolean Then
                cell.SetCellValue(CBool(x.Value))
            ElseIf TypeOf x.Value Is CellError Then
                Try
                    cell.SetCellErrorValue(NS.FormulaError.ForString(x.Value.ToString()).Code)
                Catch
                    cell.SetCellValue(x.Value.ToString())
                End Try
            ElseIf x.Value IsNot Nothing Then
                cell.SetCellValue(x.Value.ToString())
            End If
        End Sub

        Private Sub WriteSheet(wb As NS.IWorkbook, sh As NS.ISheet, ws As IWorksheet, styleFor As Func(Of StyleDesc, NS.ICellStyle), col As Colors)
            Dim lastRow = wb.SpreadsheetVersion.LastRowIndex, lastCol = wb.SpreadsheetVersion.LastColumnIndex
            sh.DefaultRowHeightInPoints = CSng(ws.DefaultRowHeight)
            For Each kv In ws.ColWidths
                If kv.Key <= lastCol Then sh.SetColumnWidth(kv.Key, Math.Min(255, kv.Value) * 256)
            Next
            For Each c In ws.HiddenCols.Where(Function(x) x <= lastCol)
                sh.SetColumnHidden(c, True)
            Next
            For Each kv In ws.ColStyles
                If kv.Key <= lastCol Then sh.SetDefaultColumnStyle(kv.Key, styleFor(kv.Value))
            Next
            For Each r In ws.RowHeights.Keys.Union(ws.HiddenRows).Union(ws.RowStyles.Keys).Where(Function(x) x <= lastRow).ToArray()
                Dim row = If(sh.GetRow(r), sh.CreateRow(r))
                Dim h As Double, s As StyleDesc = Nothing
                If ws.RowHeights.TryGetValue(r, h) Then row.HeightInPoints = CSng(h)
                If ws.HiddenRows.Contains(r) Then row.ZeroHeight = True
                If ws.RowStyles.TryGetValue(r, s) Then row.RowStyle = styleFor(s)
            Next
            Dim clip = Function(x As Rect) New NU.CellRangeAddress(x.R1, Math.Min(x.R2, lastRow), x.C1, Math.Min(x.C2, lastCol))
            For Each m In ws.Merges
                If m.R1 <= lastRow AndAlso m.C1 <= lastCol Then sh.AddMergedRegion(clip(m))
            Next
            If ws.FilterArea.HasValue AndAlso ws.FilterArea.Value.R1 <= lastRow AndAlso ws.FilterArea.Value.C1 <= lastCol Then sh.SetAutoFilter(clip(ws.FilterArea.Value))
            Dim helper = sh.GetDataValidationHelper()
            For Each v In ws.Validations
                Try
                    Dim f1 = If(v.Formula1.StartsWith("="), v.Formula1.Substring(1), v.Formula1)
                    ' Limits keep their "=": a number without it is a value (.xls keeps it so), a formula with it.
                    Dim n1 = v.Formula1, n2 = If(v.Formula2 = "", Nothing, v.Formula2)
                    Dim op = CInt(v.Operator)
                    Dim c As NS.IDataValidationConstraint
                    Select Case v.Type
                        Case ValidationType.List
                            c = If(v.Formula1.StartsWith("="), helper.CreateFormulaListConstraint(f1), helper.CreateExplicitListConstraint(v.Formula1.Split(","c)))
                        Case ValidationType.WholeNumber : c = helper.CreateintConstraint(op, n1, n2)
                        Case ValidationType.Decimal : c = helper.CreateDecimalConstraint(op, n1, n2)
                        Case ValidationType.TextLength : c = helper.CreateTextLengthConstraint(op, n1, n2)
                        Case ValidationType.Date : c = helper.CreateDateConstraint(op, n1, n2, "")
                        Case ValidationType.Time : c = helper.CreateTimeConstraint(op, n1, n2)
                        Case ValidationType.Custom : c = helper.CreateCustomConstraint(f1)
                        Case Else : Continue For
                    End Select
                    Dim list As New NU.CellRangeAddressList()
                    For Each g In v.Regions
                        If g.R1 <= lastRow AndAlso g.C1 <= lastCol Then list.AddCellRangeAddress(clip(g))
                    Next
                    Dim dv = helper.CreateValidation(c, list)
                    dv.ErrorStyle = CInt(v.AlertStyle) : dv.EmptyCellAllowed = v.IgnoreBlank : dv.ShowErrorBox = v.ShowError : dv.ShowPromptBox = v.ShowInput
                    dv.SuppressDropDownArrow = Not v.InCellDropdown
                    dv.CreateErrorBox(v.ErrorTitle, v.ErrorMessage) : dv.CreatePromptBox(v.InputTitle, v.InputMessage)
                    sh.AddValidationData(dv)
                Catch
                End Try
            Next
            Dim cf = sh.SheetConditionalFormatting
            For Each f In ws.FormatRules
                Try
                    Dim f1 = f.Formula1.TrimStart("="c), f2 = f.Formula2.TrimStart("="c)
                    Dim rule = If(f.Type = FormatConditionType.Expression, cf.CreateConditionalFormattingRule(f1),
                                  If(f.Operator = FormatConditionOperator.Between OrElse f.Operator = FormatConditionOperator.NotBetween,
                                     cf.CreateConditionalFormattingRule(CType(f.Operator, NS.ComparisonOperator), f1, f2), cf.CreateConditionalFormattingRule(CType(f.Operator, NS.ComparisonOperator), f1)))
                    Dim font = rule.CreateFontFormatting()
                    font.SetFontStyle(f.Style.Italic, f.Style.Bold)
                    If col.Hssf IsNot Nothing Then font.FontColorIndex = col.Index(f.Style.FontColor) Else font.FontColor = col.Xssf(f.Style.FontColor)
                    If f.Style.Pattern <> 0 Then
                        Dim fill = rule.CreatePatternFormatting()
                        fill.FillPattern = NS.FillPattern.SolidForeground
                        If col.Hssf IsNot Nothing Then fill.FillBackgroundColor = col.Index(f.Style.FillColor) Else fill.FillBackgroundColorColor = col.Xssf(f.Style.FillColor)
                    End If
                    cf.AddConditionalFormatting(f.Regions.Where(Function(g) g.R1 <= lastRow AndAlso g.C1 <= lastCol).Select(clip).ToArray(), rule)
                Catch
                End Try
            Next
            Dim ch = wb.GetCreationHelper()
            For Each l In ws.Links
                Try
                    If l.Area.R1 > lastRow OrElse l.Area.C1 > lastCol Then Continue For
                    Dim h = ch.CreateHyperlink(If(l.Address = "", NS.HyperlinkType.Document, NS.HyperlinkType.Url))
                    h.Address = If(l.Address = "", l.SubAddress, l.Address)
                    If TypeOf h Is NX.XSSFHyperlink Then DirectCast(h, NX.XSSFHyperlink).Tooltip = l.ScreenTip
                    Dim row = If(sh.GetRow(l.Area.R1), sh.CreateRow(l.Area.R1))
                    Dim cell = If(row.GetCell(l.Area.C1), row.CreateCell(l.Area.C1))
                    cell.Hyperlink = h
                Catch
                End Try
            Next
            Dim ps = sh.PrintSetup, pg = ws.PageSetup
            ps.Landscape = pg.Orientation = PageOrientation.Landscape
            ps.PaperSize = CShort(pg.PaperSize)
            ps.NoColor = pg.BlackAndWhite
            sh.FitToPage = pg.FitToPages
            If pg.FitToPages Then
                ps.FitWidth = CShort(Val(pg.FitToPagesWide)) : ps.FitHeight = CShort(Val(pg.FitToPagesTall))
            ElseIf IsNumeric(pg.Zoom) Then
                ps.Scale = CShort(pg.Zoom)
            End If
            sh.SetMargin(NS.MarginType.LeftMargin, pg.LeftMargin / 72) : sh.SetMargin(NS.MarginType.RightMargin, pg.RightMargin / 72)
            sh.SetMargin(NS.MarginType.TopMargin, pg.TopMargin / 72) : sh.SetMargin(NS.MarginType.BottomMargin, pg.BottomMargin / 72)
            ps.HeaderMargin = pg.HeaderMargin / 72 : ps.FooterMargin = pg.FooterMargin / 72
            sh.HorizontallyCenter = pg.CenterHorizontally : sh.VerticallyCenter = pg.CenterVertically
            sh.IsPrintGridlines = pg.PrintGridlines : sh.IsPrintRowAndColumnHeadings = pg.PrintHeadings
            Try
                If pg.PrintTitleRows <> "" Then sh.RepeatingRows = NU.CellRangeAddress.ValueOf(pg.PrintTitleRows.Replace("$", ""))
                If pg.PrintTitleColumns <> "" Then sh.RepeatingColumns = NU.CellRangeAddress.ValueOf(pg.PrintTitleColumns.Replace("$", ""))
            Catch
            End Try
            If ws.Password IsNot Nothing Then sh.ProtectSheet(ws.Password)
            If ws.Freeze.Cols > 0 OrElse ws.Freeze.Rows > 0 Then sh.CreateFreezePane(ws.Freeze.Cols, ws.Freeze.Rows)
            Dim sel = ws.Selection
            If sel.R1 <= lastRow AndAlso sel.C1 <= lastCol Then sh.ActiveCell = New NU.CellAddress(sel.R1, sel.C1)
            WritePictures(wb, sh, ws, lastRow, lastCol)
        End Sub

        ''' <summary>Pictures go into the file as pictures too, so that other programs show them.</summary>
        Private Sub WritePictures(wb As NS.IWorkbook, sh As NS.ISheet, ws As IWorksheet, lastRow As Integer, lastCol As Integer)
            Dim drawing As NS.IDrawing = Nothing
            Dim hssf = TypeOf wb Is NH.HSSFWorkbook
            For Each s In ws.ShapeList.Where(Function(x) x.PictureData IsNot Nothing AndAlso x.PictureData.Length > 4)
                Try
                    Dim b = s.PictureData
                    Dim kind = If(b(0) = &H89 AndAlso b(1) = &H50, NS.PictureType.PNG, If(b(0) = &HFF AndAlso b(1) = &HD8, NS.PictureType.JPEG, NS.PictureType.None))
                    If kind = NS.PictureType.None Then Continue For
                    If drawing Is Nothing Then drawing = sh.CreateDrawingPatriarch()
                    Dim at = Function(x As Double, y As Double)
                                 Dim c = 0, r = 0
                                 Do While c < lastCol AndAlso x >= ws.ColPoints(c) AndAlso ws.ColPoints(c) > 0
                                     x -= ws.ColPoints(c) : c += 1
                                 Loop
                                 Do While r < lastRow AndAlso y >= ws.RowPoints(r) AndAlso ws.RowPoints(r) > 0
                                     y -= ws.RowPoints(r) : r += 1
                                 Loop
                                 If hssf Then Return (c, r, CInt(Math.Min(1023, x / Math.Max(1, ws.ColPoints(c)) * 1024)), CInt(Math.Min(255, y / Math.Max(1, ws.RowPoints(r)) * 256)))
                                 Return (c, r, CInt(x * 12700), CInt(y * 12700))
                             End Function
                    Dim p1 = at(s.Left, s.Top), p2 = at(s.Left + s.Width, s.Top + s.Height)
                    Dim anchor = drawing.CreateAnchor(p1.Item3, p1.Item4, p2.Item3, p2.Item4, p1.Item1, p1.Item2, p2.Item1, p2.Item2)
                    drawing.CreatePicture(anchor, wb.AddPicture(b, kind))
                Catch
                End Try
            Next
        End Sub

        ''' <summary>The cells' comments, on the drawing that holds the sheet's pictures.</summary>
        Private Sub WriteComments(wb As NS.IWorkbook, sh As NS.ISheet, ws As IWorksheet, lastRow As Integer, lastCol As Integer)
            For Each kv In ws.CellMap.Where(Function(x) x.Value.Comment IsNot Nothing)
                Dim r = CInt(kv.Key \ 16384), c = CInt(kv.Key Mod 16384)
                If r > lastRow OrElse c > lastCol Then Continue For
                Dim drawing = If(sh.DrawingPatriarch, sh.CreateDrawingPatriarch())
                Dim anchor = wb.GetCreationHelper().CreateClientAnchor()
                anchor.Col1 = c + 1 : anchor.Row1 = r : anchor.Col2 = c + 3 : anchor.Row2 = r + 4
                Dim note = drawing.CreateCellComment(anchor)
                note.String = wb.GetCreationHelper().CreateRichTextString(kv.Value.Comment)
                Dim row = If(sh.GetRow(r), sh.CreateRow(r))
                row.GetCell(c, NS.MissingCellPolicy.CREATE_NULL_AS_BLANK).CellComment = note
            Next
        End Sub
#End Region

#Region "Calculation"
        ''' <summary>NPOI's copy of the values and formulas, with its evaluator; kept in step cell by cell until the structure changes.</summary>
        Private NotInheritable Class CalcState
            Public Wb As New NX.XSSFWorkbook()
            Public Map As Dictionary(Of IWorksheet, NS.ISheet)
            Public Ev As NS.IFormulaEvaluator
        End Class

        Private Function State(book As IWorkbook) As CalcState
            Dim st = TryCast(book.Calc, CalcState)
            If st Is Nothing Then
                st = New CalcState
                st.Map = Write(book, st.Wb, False)
                st.Ev = st.Wb.GetCreationHelper().CreateFormulaEvaluator()
                book.Calc = st
            End If
            Return st
        End Function

        ''' <summary>Copies one changed cell into the evaluator's workbook, when there is one.</summary>
        Public Sub SyncCell(book As IWorkbook, ws As IWorksheet, r As Integer, c As Integer)
            Dim st = TryCast(book.Calc, CalcState)
            If st Is Nothing Then Return
            Dim sh As NS.ISheet = Nothing
            If Not st.Map.TryGetValue(ws, sh) Then book.Calc = Nothing : Return
            Dim row = If(sh.GetRow(r), sh.CreateRow(r))
            Dim cell = If(row.GetCell(c), row.CreateCell(c))
            Dim x = ws.GetCell(r, c)
            cell.SetCellType(NS.CellType.Blank)
            If x IsNot Nothing Then WriteCell(cell, x, False)
            If cell.CellType = NS.CellType.Formula Then st.Ev.NotifySetFormula(cell) Else st.Ev.NotifyUpdateCell(cell)
        End Sub

        ''' <summary>Recalculates every formula of the workbook with NPOI's evaluator and keeps the results in the cells.</summary>
        Public Sub Calculate(book As IWorkbook)
            If Not book.SheetList.Any(Function(s) s.CellMap.Values.Any(Function(c) c.Formula IsNot Nothing)) Then Return
            Dim st = State(book)
            For Each ws In book.SheetList
                For Each kv In ws.CellMap
                    If kv.Value.Formula Is Nothing Then Continue For
                    Dim cell = st.Map(ws).GetRow(CInt(kv.Key \ 16384))?.GetCell(CInt(kv.Key Mod 16384))
                    kv.Value.Value = If(cell Is Nothing, New CellError("#REF!"), Result(st.Ev, cell))
                Next
            Next
        End Sub

        Private Function Result(ev As NS.IFormulaEvaluator, cell As NS.ICell) As Object
            If cell.CellType <> NS.CellType.Formula Then Return New CellError("#NAME?")
            Try
                Dim v = ev.Evaluate(cell)
                If v Is Nothing Then Return Nothing
                Select Case v.CellType
                    Case NS.CellType.Numeric : Return v.NumberValue
                    Case NS.CellType.String : Return If(v.StringValue = "", Nothing, v.StringValue)
                    Case NS.CellType.Boolean : Return v.BooleanValue
                    Case NS.CellType.Error : Return New CellError(NS.FormulaError.ForInt(v.ErrorValue).String)
                    Case Else : Return Nothing
                End Select
            Catch ex As NotImplementedException
                Return New CellError("#NAME?")
            Catch
                Return New CellError("#VALUE!")
            End Try
        End Function

        ''' <summary>The value of a formula as if it stood on the sheet; Nothing when NPOI cannot read it.</summary>
        Public Function Evaluate(ws As IWorksheet, formula As String) As Object
            Dim st = State(ws.Book)
            Dim f = If(formula, "").Trim()
            If f.StartsWith("=") Then f = f.Substring(1)
            Dim row = If(st.Map(ws).GetRow(A1.MaxRow), st.Map(ws).CreateRow(A1.MaxRow))
            Dim cell = If(row.GetCell(A1.MaxCol), row.CreateCell(A1.MaxCol))
            Try
                cell.SetCellFormula(f)
            Catch
                Return Nothing
            End Try
            st.Ev.NotifySetFormula(cell)
            Dim v = Result(st.Ev, cell)
            Return If(TypeOf v Is CellError, v.ToString(), v)
        End Function
#End Region
    End Module
End Namespace
