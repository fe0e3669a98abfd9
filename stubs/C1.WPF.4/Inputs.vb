' Stand-in for ComponentOne WPF (C1.WPF.4): text, masked and numeric boxes, progress bar, drop-downs, drag and drop, TypeEx.
Imports System.Globalization
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Namespace C1.WPF

    ''' <summary>A text box with a Watermark shown while it is empty and unfocused.</summary>
    Public Class C1TextBoxBase
        Inherits TextBox

        Public Shared ReadOnly WatermarkProperty As DependencyProperty = Reg(Of C1TextBoxBase, Object)("Watermark", Nothing, Sub(t, v) t.UpdateWatermark())

        Private _watermark As WatermarkAdorner

        Public Property Watermark As Object
            Get
                Return GetValue(WatermarkProperty)
            End Get
            Set(value As Object)
                SetValue(WatermarkProperty, value)
            End Set
        End Property

        Public Sub New()
            AddHandler Loaded, Sub(s, e) UpdateWatermark()
        End Sub

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            UpdateWatermark()
        End Sub
        Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnGotKeyboardFocus(e)
            UpdateWatermark()
        End Sub
        Protected Overrides Sub OnLostKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnLostKeyboardFocus(e)
            UpdateWatermark()
        End Sub

        Private Sub UpdateWatermark()
            Dim show As Boolean = Watermark IsNot Nothing AndAlso Text = "" AndAlso Not IsKeyboardFocusWithin
            Dim layer = Documents.AdornerLayer.GetAdornerLayer(Me)
            If layer Is Nothing Then Return
            If show AndAlso _watermark Is Nothing Then
                _watermark = New WatermarkAdorner(Me)
                layer.Add(_watermark)
            ElseIf Not show AndAlso _watermark IsNot Nothing Then
                layer.Remove(_watermark)
                _watermark = Nothing
            End If
            If _watermark IsNot Nothing Then _watermark.InvalidateVisual()
        End Sub

        Private Class WatermarkAdorner
            Inherits Documents.Adorner
            Private ReadOnly _box As C1TextBoxBase
            Public Sub New(box As C1TextBoxBase)
                MyBase.New(box)
                _box = box
                IsHitTestVisible = False
            End Sub
            Protected Overrides Sub OnRender(dc As DrawingContext)
                Dim ft As New FormattedText(_box.Watermark.ToString(), CultureInfo.CurrentUICulture, _box.FlowDirection,
                    New Typeface(_box.FontFamily, FontStyles.Italic, _box.FontWeight, _box.FontStretch), _box.FontSize, Brushes.Gray, VisualTreeHelper.GetDpi(_box).PixelsPerDip)
                dc.DrawText(ft, New Point(_box.Padding.Left + _box.BorderThickness.Left + 3, Math.Max(0, (_box.ActualHeight - ft.Height) / 2)))
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' A text box for digits. MaskProvider "min~max" (e.g. "0~9999999999") lets in only digits (and a
    ''' leading minus when min is negative) and no value above max.
    ''' </summary>
    Public Class C1MaskedTextBox
        Inherits C1TextBoxBase

        Public Shared ReadOnly MaskProviderProperty As DependencyProperty = Reg(Of C1MaskedTextBox, String)("MaskProvider", Nothing)

        Public Property MaskProvider As String
            Get
                Return CStr(GetValue(MaskProviderProperty))
            End Get
            Set(value As String)
                SetValue(MaskProviderProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnPreviewTextInput(e As TextCompositionEventArgs)
            Dim range = If(MaskProvider, "").Split("~"c)
            Dim min, max As Decimal
            If range.Length = 2 AndAlso Decimal.TryParse(range(0), min) AndAlso Decimal.TryParse(range(1), max) Then
                Dim proposed As String = Text.Remove(SelectionStart, SelectionLength).Insert(SelectionStart, e.Text)
                Dim value As Decimal
                If Not (proposed = "-" AndAlso min < 0) AndAlso Not (Decimal.TryParse(proposed, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, value) AndAlso value <= max AndAlso (value >= 0 OrElse min < 0)) Then
                    e.Handled = True
                    Return
                End If
            End If
            MyBase.OnPreviewTextInput(e)
        End Sub
    End Class

    ''' <summary>
    ''' A number box: Value kept between Minimum and Maximum, shown with Format, changed by typing or by the
    ''' up and down buttons (Increment). ValueChanged reports the new value.
    ''' </summary>
    <TemplatePart(Name:="PART_Text", Type:=GetType(TextBox))>
    Public Class C1NumericBox
        Inherits Control

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(C1NumericBox),
            New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf ValueChangedCallback, AddressOf CoerceToRange))
        Public Shared ReadOnly MinimumProperty As DependencyProperty = Reg(Of C1NumericBox, Double)("Minimum", Double.MinValue, Sub(n, v) n.CoerceValue(ValueProperty))
        Public Shared ReadOnly MaximumProperty As DependencyProperty = Reg(Of C1NumericBox, Double)("Maximum", Double.MaxValue, Sub(n, v) n.CoerceValue(ValueProperty))
        Public Shared ReadOnly IncrementProperty As DependencyProperty = Reg(Of C1NumericBox, Double)("Increment", 1.0)
        Public Shared ReadOnly FormatProperty As DependencyProperty = Reg(Of C1NumericBox, String)("Format", "", Sub(n, v) n.ShowValue())
        Public Shared ReadOnly ShowButtonsProperty As DependencyProperty = Reg(Of C1NumericBox, Boolean)("ShowButtons", True)

        Private _text As TextBox

        Shared Sub New()
            Dim spin = Function(name As String, glyph As Char) El(GetType(RepeatButton), name).Set(ContentControl.ContentProperty, CStr(glyph)).Set(FontSizeProperty, 8.0).
                Set(PaddingProperty, New Thickness(0)).Set(FocusableProperty, False)
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1NumericBox), New FrameworkPropertyMetadata(GetType(C1NumericBox)))
            UseTemplate(GetType(C1NumericBox), El(GetType(Border)).TemplateBinding(Border.BackgroundProperty, BackgroundProperty).TemplateBinding(Border.BorderBrushProperty, BorderBrushProperty).
                TemplateBinding(Border.BorderThicknessProperty, BorderThicknessProperty).Add(El(GetType(DockPanel)).Add(
                    El(GetType(UniformGrid)).Set(DockPanel.DockProperty, Dock.Right).Set(UniformGrid.RowsProperty, 2).Set(WidthProperty, 16.0).
                        TemplateBinding(VisibilityProperty, ShowButtonsProperty, BoolToVisibility).Add(spin("PART_Up", ChrW(&H25B4)), spin("PART_Down", ChrW(&H25BE))),
                    El(GetType(TextBox), "PART_Text").Set(BorderThicknessProperty, New Thickness(0)).Set(BackgroundProperty, Brushes.Transparent).
                        Set(VerticalContentAlignmentProperty, VerticalAlignment.Center).Set(HorizontalContentAlignmentProperty, HorizontalAlignment.Right))))
            BackgroundProperty.OverrideMetadata(GetType(C1NumericBox), New FrameworkPropertyMetadata(Brushes.White))
            BorderBrushProperty.OverrideMetadata(GetType(C1NumericBox), New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromRgb(&HAB, &HAD, &HB3))))
            BorderThicknessProperty.OverrideMetadata(GetType(C1NumericBox), New FrameworkPropertyMetadata(New Thickness(1)))
            IsTabStopProperty.OverrideMetadata(GetType(C1NumericBox), New FrameworkPropertyMetadata(False))
        End Sub

        Public Event ValueChanged As EventHandler(Of PropertyChangedEventArgs(Of Double))

        Public Property Value As Double
            Get
                Return CDbl(GetValue(ValueProperty))
            End Get
            Set(value As Double)
                SetValue(ValueProperty, value)
            End Set
        End Property
        Public Property Minimum As Double
            Get
                Return CDbl(GetValue(MinimumProperty))
            End Get
            Set(value As Double)
                SetValue(MinimumProperty, value)
            End Set
        End Property
        Public Property Maximum As Double
            Get
                Return CDbl(GetValue(MaximumProperty))
            End Get
            Set(value As Double)
                SetValue(MaximumProperty, value)
            End Set
        End Property
        Public Property Increment As Double
            Get
                Return CDbl(GetValue(IncrementProperty))
            End Get
            Set(value As Double)
                SetValue(IncrementProperty, value)
            End Set
        End Property
        Public Property Format As String
            Get
                Return CStr(GetValue(FormatProperty))
            End Get
            Set(value As String)
                SetValue(FormatProperty, value)
            End Set
        End Property
        Public Property ShowButtons As Boolean
            Get
                Return CBool(GetValue(ShowButtonsProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowButtonsProperty, value)
            End Set
        End Property

        Private Shared Function CoerceToRange(d As DependencyObject, v As Object) As Object
            Dim n = DirectCast(d, C1NumericBox)
            Return Math.Max(n.Minimum, Math.Min(n.Maximum, CDbl(v)))
        End Function

        Private Shared Sub ValueChangedCallback(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, C1NumericBox).OnValueChanged(CDbl(e.NewValue))
        End Sub

        Private Sub OnValueChanged(newValue As Double)
            ShowValue()
            RaiseEvent ValueChanged(Me, New PropertyChangedEventArgs(Of Double)(newValue))
        End Sub

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _text = TryCast(GetTemplateChild("PART_Text"), TextBox)
            If _text IsNot Nothing Then
                AddHandler _text.LostKeyboardFocus, Sub(s, e) ReadText()
                AddHandler _text.KeyDown, Sub(s, e)
                                              If e.Key = Key.Enter Then ReadText()
                                              If e.Key = Key.Up Then Value += Increment
                                              If e.Key = Key.Down Then Value -= Increment
                                          End Sub
            End If
            Dim up = TryCast(GetTemplateChild("PART_Up"), ButtonBase), down = TryCast(GetTemplateChild("PART_Down"), ButtonBase)
            If up IsNot Nothing Then AddHandler up.Click, Sub(s, e) Value += Increment
            If down IsNot Nothing Then AddHandler down.Click, Sub(s, e) Value -= Increment
            ShowValue()
        End Sub

        Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnGotKeyboardFocus(e)
            If e.NewFocus Is Me AndAlso _text IsNot Nothing Then _text.Focus()
        End Sub

        Private Sub ReadText()
            Dim v As Double
            If Double.TryParse(_text.Text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, v) Then Value = v
            ShowValue()
        End Sub

        Private Sub ShowValue()
            If _text IsNot Nothing Then _text.Text = Value.ToString(Format, CultureInfo.CurrentCulture)
        End Sub
    End Class

    Public Class C1ProgressBar
        Inherits ProgressBar
    End Class

    ''' <summary>
    ''' A button showing Header that opens its Content in a drop-down. With AutoClose the drop-down closes on
    ''' a click outside it or on a menu item inside it.
    ''' </summary>
    <TemplatePart(Name:="PART_Popup", Type:=GetType(Popup)), TemplatePart(Name:="PART_Toggle", Type:=GetType(ToggleButton))>
    Public Class C1DropDownButton
        Inherits C1HeaderedContentControl

        Public Shared ReadOnly IsDropDownOpenProperty As DependencyProperty = DependencyProperty.Register("IsDropDownOpen", GetType(Boolean), GetType(C1DropDownButton),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
        Public Shared ReadOnly AutoCloseProperty As DependencyProperty = Reg(Of C1DropDownButton, Boolean)("AutoClose", True, Sub(d, v) If d._popup IsNot Nothing Then d._popup.StaysOpen = Not v)

        Private _popup As Popup

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1DropDownButton), New FrameworkPropertyMetadata(GetType(C1DropDownButton)))
            UseTemplate(GetType(C1DropDownButton), El(GetType(Grid)).Add(
                El(GetType(ToggleButton), "PART_Toggle").TemplateBinding(ToggleButton.IsCheckedProperty, IsDropDownOpenProperty, twoWay:=True).TemplateBinding(BorderBrushProperty, BorderBrushProperty).
                    TemplateBinding(BorderThicknessProperty, BorderThicknessProperty).Set(HorizontalContentAlignmentProperty, HorizontalAlignment.Stretch).Add(El(GetType(DockPanel)).Add(
                        El(GetType(TextBlock)).Set(DockPanel.DockProperty, Dock.Right).Set(TextBlock.TextProperty, ChrW(&H25BE).ToString()).
                            Set(MarginProperty, New Thickness(4, 0, 2, 0)).Set(VerticalAlignmentProperty, VerticalAlignment.Center),
                        El(GetType(ContentPresenter)).TemplateBinding(ContentPresenter.ContentProperty, HeaderProperty).Set(VerticalAlignmentProperty, VerticalAlignment.Center))),
                El(GetType(Popup), "PART_Popup").TemplateBinding(Popup.IsOpenProperty, IsDropDownOpenProperty, twoWay:=True).Set(Popup.PlacementProperty, PlacementMode.Bottom).Add(
                    El(GetType(Border)).Set(Border.BackgroundProperty, Brushes.White).Set(Border.BorderBrushProperty, Brushes.Gray).Set(Border.BorderThicknessProperty, New Thickness(1)).Add(
                        El(GetType(ContentPresenter)).TemplateBinding(ContentPresenter.ContentProperty, ContentProperty)))))
        End Sub

        Public Sub New()
            [AddHandler](MenuItem.ClickEvent, New RoutedEventHandler(Sub(s, e) If AutoClose Then IsDropDownOpen = False))
        End Sub

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _popup = TryCast(GetTemplateChild("PART_Popup"), Popup)
            Dim toggle = TryCast(GetTemplateChild("PART_Toggle"), UIElement)
            If _popup Is Nothing Then Return
            _popup.PlacementTarget = toggle
            _popup.StaysOpen = Not AutoClose
            ' While the drop-down is open a click on the button only closes it (it does not reopen it).
            If toggle IsNot Nothing Then
                AddHandler _popup.Opened, Sub(s, e) toggle.IsHitTestVisible = Not _popup.StaysOpen
                AddHandler _popup.Closed, Sub(s, e) toggle.IsHitTestVisible = True
            End If
        End Sub

        Public Property IsDropDownOpen As Boolean
            Get
                Return CBool(GetValue(IsDropDownOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsDropDownOpenProperty, value)
            End Set
        End Property
        Public Property AutoClose As Boolean
            Get
                Return CBool(GetValue(AutoCloseProperty))
            End Get
            Set(value As Boolean)
                SetValue(AutoCloseProperty, value)
            End Set
        End Property
    End Class

    Public Class C1DropDown
        Inherits C1DropDownButton
    End Class

    ''' <summary>A rating control (used here only as a style target).</summary>
    Public Class RateBox
        Inherits Control
    End Class

    Public NotInheritable Class TypeEx
        Private Sub New()
        End Sub
        ''' <summary>Whether t (or the type inside a Nullable) is a numeric type.</summary>
        Public Shared Function IsNumeric(t As Type) As Boolean
            If t Is Nothing Then Return False
            t = If(Nullable.GetUnderlyingType(t), t)
            If t.IsEnum Then Return False
            Select Case Type.GetTypeCode(t)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
            End Select
            Return False
        End Function
    End Class

    Public Delegate Sub DragDropEventHandler(source As Object, e As DragDropEventArgs)

    ''' <summary>Data of a drop on a registered target.</summary>
    Public Class DragDropEventArgs
        Inherits EventArgs
        Public Sub New(data As IDataObject)
            Me.Data = data
        End Sub
        Public ReadOnly Property Data As IDataObject
    End Class

    ''' <summary>Raises DragDrop when something is dropped on an element registered as a drop target.</summary>
    Public Class C1DragDropManager
        Public Event DragDrop As DragDropEventHandler

        Public Sub RegisterDropTarget(target As UIElement, register As Boolean)
            RemoveHandler target.Drop, AddressOf OnDrop
            target.AllowDrop = register
            If register Then AddHandler target.Drop, AddressOf OnDrop
        End Sub

        Private Sub OnDrop(sender As Object, e As DragEventArgs)
            RaiseEvent DragDrop(Me, New DragDropEventArgs(e.Data))
        End Sub
    End Class

End Namespace
