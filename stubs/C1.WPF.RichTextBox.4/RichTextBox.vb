' Stand-in for ComponentOne WPF (C1.WPF.RichTextBox.4): C1RichTextBox, its selection (C1TextRange) and text decorations.
Imports System.Collections.ObjectModel
Imports System.Windows.Documents
Imports System.Windows.Navigation
Imports C1.WPF.RichTextBox.Documents

Namespace C1.WPF.RichTextBox

    ''' <summary>Data of RequestNavigate (the program's handler reads none).</summary>
    Public Class RequestNavigateEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' A rich text box whose document is read and written as HTML (Html) or plain text (Text). Selection formats
    ''' the selected text; a click on a link raises RequestNavigate.
    ''' </summary>
    Public Class C1RichTextBox
        Inherits Controls.RichTextBox

        Public Sub New()
            IsDocumentEnabled = True
            [AddHandler](Hyperlink.RequestNavigateEvent, New RequestNavigateEventHandler(Sub(s, e)
                                                                                           RaiseEvent RequestNavigate(Me, New RequestNavigateEventArgs())
                                                                                           e.Handled = True
                                                                                       End Sub))
        End Sub

        Public Event RequestNavigate As EventHandler(Of RequestNavigateEventArgs)
        Public Shadows Event SelectionChanged As EventHandler

        Public Shadows ReadOnly Property Selection As C1TextRange
            Get
                Return New C1TextRange(Me)
            End Get
        End Property

        ''' <summary>The document as HTML.</summary>
        Public Property Html As String
            Get
                Return HtmlText.Write(Document)
            End Get
            Set(value As String)
                Document = HtmlText.Read(value)
            End Set
        End Property

        ''' <summary>The document's plain text (paragraphs end with a line break, the last one without).</summary>
        Public ReadOnly Property Text As String
            Get
                Dim t As String = New TextRange(Document.ContentStart, Document.ContentEnd).Text
                Return If(t.EndsWith(vbCrLf), t.Substring(0, t.Length - 2), t)
            End Get
        End Property

        Public Property HideCaret As Boolean
            Get
                Return CaretBrush Is Brushes.Transparent
            End Get
            Set(value As Boolean)
                CaretBrush = If(value, Brushes.Transparent, Nothing)
            End Set
        End Property

        Public Property HideSelection As Boolean
            Get
                Return SelectionOpacity = 0
            End Get
            Set(value As Boolean)
                SelectionOpacity = If(value, 0, 0.4)
            End Set
        End Property

        Protected Overrides Sub OnSelectionChanged(e As RoutedEventArgs)
            MyBase.OnSelectionChanged(e)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>HTML for a flow document and back (paragraphs, lists, bold, italic, underline, colours, sizes, links, line breaks).</summary>
    Friend Module HtmlText
        Private Function ColorText(b As Brush) As String
            Dim c = TryCast(b, SolidColorBrush)
            Return If(c Is Nothing, Nothing, String.Format("#{0:X2}{1:X2}{2:X2}", c.Color.R, c.Color.G, c.Color.B))
        End Function

        Public Function Write(doc As FlowDocument) As String
            Dim sb As New Text.StringBuilder()
            WriteBlocks(sb, doc.Blocks, doc)
            Return sb.ToString()
        End Function

        Private Sub WriteBlocks(sb As Text.StringBuilder, blocks As BlockCollection, doc As FlowDocument)
            For Each b In blocks
                If TypeOf b Is Paragraph Then
                    Dim p = DirectCast(b, Paragraph)
                    sb.Append("<p")
                    If p.TextAlignment <> TextAlignment.Left Then sb.Append(" style=""text-align:" & p.TextAlignment.ToString().ToLowerInvariant() & """")
                    sb.Append(">")
                    WriteInlines(sb, p.Inlines, doc)
                    sb.Append("</p>")
                ElseIf TypeOf b Is List Then
                    Dim l = DirectCast(b, List)
                    Dim tag As String = If(l.MarkerStyle = TextMarkerStyle.Decimal, "ol", "ul")
                    sb.Append("<" & tag & ">")
                    For Each li As ListItem In l.ListItems
                        sb.Append("<li>")
                        WriteBlocks(sb, li.Blocks, doc)
                        sb.Append("</li>")
                    Next
                    sb.Append("</" & tag & ">")
                ElseIf TypeOf b Is Section Then
                    WriteBlocks(sb, DirectCast(b, Section).Blocks, doc)
                End If
            Next
        End Sub

        Private Sub WriteInlines(sb As Text.StringBuilder, inlines As InlineCollection, doc As FlowDocument)
            For Each i In inlines
                If TypeOf i Is Run Then
                    Dim style As New List(Of String)
                    If i.FontWeight <> doc.FontWeight Then style.Add("font-weight:" & If(i.FontWeight.ToOpenTypeWeight() >= 600, "bold", "normal"))
                    If i.FontStyle <> doc.FontStyle Then style.Add("font-style:" & If(i.FontStyle = FontStyles.Normal, "normal", "italic"))
                    If i.TextDecorations IsNot Nothing AndAlso i.TextDecorations.Count > 0 Then style.Add("text-decoration:underline")
                    If ColorText(i.Foreground) <> ColorText(doc.Foreground) Then style.Add("color:" & ColorText(i.Foreground))
                    If i.Background IsNot Nothing Then style.Add("background-color:" & ColorText(i.Background))
                    If i.FontSize <> doc.FontSize Then style.Add("font-size:" & i.FontSize.ToString(Globalization.CultureInfo.InvariantCulture) & "px")
                    If Not Equals(i.FontFamily, doc.FontFamily) Then style.Add("font-family:" & i.FontFamily.Source)
                    Dim text As String = Net.WebUtility.HtmlEncode(DirectCast(i, Run).Text)
                    sb.Append(If(style.Count = 0, text, "<span style=""" & String.Join(";", style) & """>" & text & "</span>"))
                ElseIf TypeOf i Is LineBreak Then
                    sb.Append("<br/>")
                ElseIf TypeOf i Is Hyperlink Then
                    Dim h = DirectCast(i, Hyperlink)
                    sb.Append("<a href=""" & Net.WebUtility.HtmlEncode(If(h.NavigateUri Is Nothing, "", h.NavigateUri.OriginalString)) & """>")
                    WriteInlines(sb, h.Inlines, doc)
                    sb.Append("</a>")
                ElseIf TypeOf i Is Span Then
                    WriteInlines(sb, DirectCast(i, Span).Inlines, doc)
                End If
            Next
        End Sub

        Private ReadOnly Tag As New Text.RegularExpressions.Regex("<!--.*?-->|<(/?)([a-zA-Z][a-zA-Z0-9]*)([^>]*)>|([^<]+)", Text.RegularExpressions.RegexOptions.Singleline)
        Private ReadOnly Attr As New Text.RegularExpressions.Regex("([a-zA-Z-]+)\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)")
        Private ReadOnly BlockTags As New HashSet(Of String)({"p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "li", "tr", "blockquote", "pre", "table", "ul", "ol", "body", "center"})

        ''' <summary>A flow document from HTML (what it cannot show, such as images and scripts, is left out).</summary>
        Public Function Read(html As String) As FlowDocument
            Dim doc As New FlowDocument()
            Dim para As Paragraph = Nothing
            Dim target As InlineCollection = Nothing
            Dim formats As New List(Of KeyValuePair(Of String, Action(Of TextElement)))
            Dim links As New Stack(Of InlineCollection)
            Dim skip As String = Nothing
            Dim align As TextAlignment = TextAlignment.Left
            Dim newPara = Sub()
                              para = New Paragraph() With {.TextAlignment = align}
                              doc.Blocks.Add(para)
                              target = para.Inlines
                              links.Clear()
                          End Sub
            For Each m As Text.RegularExpressions.Match In Tag.Matches(If(html, ""))
                Dim name As String = m.Groups(2).Value.ToLowerInvariant()
                If skip IsNot Nothing Then
                    If m.Groups(1).Value = "/" AndAlso name = skip Then skip = Nothing
                    Continue For
                End If
                If m.Groups(4).Success Then
                    Dim t As String = Text.RegularExpressions.Regex.Replace(Net.WebUtility.HtmlDecode(m.Groups(4).Value), "\s+", " ")
                    If t.Trim() = "" AndAlso (para Is Nothing OrElse para.Inlines.Count = 0) Then Continue For
                    If para Is Nothing Then newPara()
                    Dim run As New Run(t)
                    For Each f In formats
                        f.Value.Invoke(run)
                    Next
                    target.Add(run)
                    Continue For
                End If
                If name = "" Then Continue For
                Dim closing As Boolean = m.Groups(1).Value = "/"
                Dim attrs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each a As Text.RegularExpressions.Match In Attr.Matches(m.Groups(3).Value)
                    attrs(a.Groups(1).Value) = a.Groups(2).Value.Trim(""""c, "'"c)
                Next
                If name = "script" OrElse name = "style" OrElse name = "head" OrElse name = "title" Then
                    If Not closing AndAlso Not m.Groups(3).Value.EndsWith("/") Then skip = name
                ElseIf name = "br" Then
                    If para Is Nothing Then newPara()
                    target.Add(New LineBreak())
                ElseIf BlockTags.Contains(name) Then
                    align = TextAlignment.Left
                    If Not closing Then align = Alignment(attrs)
                    para = Nothing
                ElseIf name = "a" Then
                    If closing Then
                        If links.Count > 0 Then target = links.Pop()
                    Else
                        If para Is Nothing Then newPara()
                        Dim link As New Hyperlink()
                        Dim href As String = Nothing, uri As Uri = Nothing
                        If attrs.TryGetValue("href", href) AndAlso Uri.TryCreate(href, UriKind.RelativeOrAbsolute, uri) Then link.NavigateUri = uri
                        target.Add(link)
                        links.Push(target)
                        target = link.Inlines
                    End If
                ElseIf closing Then
                    Dim i As Integer = formats.FindLastIndex(Function(f) f.Key = name)
                    If i >= 0 Then formats.RemoveAt(i)
                Else
                    Dim f As Action(Of TextElement) = Format(name, attrs)
                    If f IsNot Nothing Then formats.Add(New KeyValuePair(Of String, Action(Of TextElement))(name, f))
                End If
            Next
            Return doc
        End Function

        Private Function Alignment(attrs As Dictionary(Of String, String)) As TextAlignment
            Dim a As String = Nothing
            If Not attrs.TryGetValue("align", a) Then
                Dim style As String = Nothing
                If attrs.TryGetValue("style", style) Then Styles(style).TryGetValue("text-align", a)
            End If
            Select Case If(a, "").ToLowerInvariant()
                Case "center" : Return TextAlignment.Center
                Case "right" : Return TextAlignment.Right
                Case "justify" : Return TextAlignment.Justify
                Case Else : Return TextAlignment.Left
            End Select
        End Function

        Private Function Styles(style As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part In style.Split(";"c)
                Dim kv = part.Split({":"c}, 2)
                If kv.Length = 2 Then d(kv(0).Trim()) = kv(1).Trim()
            Next
            Return d
        End Function

        Private Function ParseBrush(s As String) As Brush
            Try
                Return New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString(s), Color))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>What an inline tag does to the text inside it.</summary>
        Private Function Format(name As String, attrs As Dictionary(Of String, String)) As Action(Of TextElement)
            Select Case name
                Case "b", "strong" : Return Sub(e) e.FontWeight = FontWeights.Bold
                Case "i", "em" : Return Sub(e) e.FontStyle = FontStyles.Italic
                Case "u" : Return Sub(e) DirectCast(e, Inline).TextDecorations = TextDecorations.Underline
                Case "s", "strike", "del" : Return Sub(e) DirectCast(e, Inline).TextDecorations = TextDecorations.Strikethrough
                Case "font", "span"
                    Dim st As Dictionary(Of String, String) = If(attrs.ContainsKey("style"), Styles(attrs("style")), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
                    Dim v As String = Nothing
                    If attrs.TryGetValue("color", v) Then st("color") = v
                    If attrs.TryGetValue("face", v) Then st("font-family") = v
                    Return Sub(e)
                               Dim x As String = Nothing, size As Double
                               If st.TryGetValue("color", x) AndAlso ParseBrush(x) IsNot Nothing Then e.Foreground = ParseBrush(x)
                               If st.TryGetValue("background-color", x) AndAlso ParseBrush(x) IsNot Nothing Then e.Background = ParseBrush(x)
                               If st.TryGetValue("font-weight", x) Then e.FontWeight = If(x = "bold" OrElse Val(x) >= 600, FontWeights.Bold, FontWeights.Normal)
                               If st.TryGetValue("font-style", x) AndAlso x = "italic" Then e.FontStyle = FontStyles.Italic
                               If st.TryGetValue("text-decoration", x) AndAlso x.Contains("underline") Then DirectCast(e, Inline).TextDecorations = TextDecorations.Underline
                               If st.TryGetValue("font-family", x) Then e.FontFamily = New FontFamily(x.Trim(""""c, "'"c))
                               If st.TryGetValue("font-size", x) AndAlso Double.TryParse(x.Replace("px", "").Replace("pt", ""), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, size) AndAlso size > 0 Then
                                   e.FontSize = If(x.EndsWith("pt"), size * 96 / 72, size)
                               End If
                           End Sub
            End Select
            Return Nothing
        End Function
    End Module

End Namespace

Namespace C1.WPF.RichTextBox.Documents

    Public Enum C1TextAlignment
        Left
        Center
        Right
        Justify
    End Enum

    Public Enum C1TextDecorationUnit
        Pixel
        Percent
    End Enum

    ''' <summary>An underline.</summary>
    Public Class C1TextDecoration
        Public Property LocationOffsetUnit As C1TextDecorationUnit
    End Class

    Public Class C1TextDecorationCollection
        Inherits Collection(Of C1TextDecoration)
    End Class

    ''' <summary>
    ''' The selected text of a C1RichTextBox. A property reads Nothing where the selection mixes values; setting it
    ''' formats the whole selection (Nothing removes the colour or the decorations).
    ''' </summary>
    Public Class C1TextRange
        Private ReadOnly _box As Controls.RichTextBox

        Friend Sub New(box As Controls.RichTextBox)
            _box = box
        End Sub

        Private Function Read(dp As DependencyProperty) As Object
            Dim v = _box.Selection.GetPropertyValue(dp)
            Return If(v Is DependencyProperty.UnsetValue, Nothing, v)
        End Function

        Private Sub Apply(dp As DependencyProperty, value As Object)
            _box.Selection.ApplyPropertyValue(dp, value)
        End Sub

        Public Property FontWeight As FontWeight?
            Get
                Dim v = Read(TextElement.FontWeightProperty)
                Return If(TypeOf v Is FontWeight, DirectCast(v, FontWeight), CType(Nothing, FontWeight?))
            End Get
            Set(value As FontWeight?)
                If value.HasValue Then Apply(TextElement.FontWeightProperty, value.Value)
            End Set
        End Property

        Public Property FontStyle As FontStyle?
            Get
                Dim v = Read(TextElement.FontStyleProperty)
                Return If(TypeOf v Is FontStyle, DirectCast(v, FontStyle), CType(Nothing, FontStyle?))
            End Get
            Set(value As FontStyle?)
                If value.HasValue Then Apply(TextElement.FontStyleProperty, value.Value)
            End Set
        End Property

        Public WriteOnly Property Foreground As Brush
            Set(value As Brush)
                Apply(TextElement.ForegroundProperty, If(value, _box.Foreground))
            End Set
        End Property

        Public WriteOnly Property InlineBackground As Brush
            Set(value As Brush)
                Apply(TextElement.BackgroundProperty, value)
            End Set
        End Property

        Public WriteOnly Property TextAlignment As C1TextAlignment?
            Set(value As C1TextAlignment?)
                If Not value.HasValue Then Return
                Dim a As TextAlignment() = {Windows.TextAlignment.Left, Windows.TextAlignment.Center, Windows.TextAlignment.Right, Windows.TextAlignment.Justify}
                Apply(Paragraph.TextAlignmentProperty, a(CInt(value.Value)))
            End Set
        End Property

        ''' <summary>The selection's underlines; Nothing when it has none.</summary>
        Public Property TextDecorations As C1TextDecorationCollection
            Get
                Dim v = TryCast(Read(Inline.TextDecorationsProperty), TextDecorationCollection)
                If v Is Nothing OrElse v.Count = 0 Then Return Nothing
                Dim c As New C1TextDecorationCollection()
                For Each d In v
                    c.Add(New C1TextDecoration With {.LocationOffsetUnit = If(d.PenOffsetUnit = TextDecorationUnit.Pixel, C1TextDecorationUnit.Pixel, C1TextDecorationUnit.Percent)})
                Next
                Return c
            End Get
            Set(value As C1TextDecorationCollection)
                Dim w As New TextDecorationCollection()
                If value IsNot Nothing Then
                    For Each d In value
                        w.Add(New TextDecoration(TextDecorationLocation.Underline, Nothing, 0, If(d.LocationOffsetUnit = C1TextDecorationUnit.Pixel, TextDecorationUnit.Pixel, TextDecorationUnit.FontRecommended), TextDecorationUnit.FontRecommended))
                    Next
                End If
                Apply(Inline.TextDecorationsProperty, w)
            End Set
        End Property
    End Class

End Namespace
