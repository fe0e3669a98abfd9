' Stand-in for ComponentOne WPF (C1.WPF.DateTimeEditors.4): C1DatePicker, C1DateTimePicker, C1TimeEditor.
Imports System.Globalization
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports C1.WPF

Namespace C1.WPF.DateTimeEditors

    Public Enum C1DateTimePickerEditMode
        [Date]
        Time
        DateTime
    End Enum

    Public Enum C1DatePickerFormat
        [Short]
        [Long]
        Custom
    End Enum

    ''' <summary>A date picker that can be made read-only: no typing, the calendar still opens.</summary>
    Public Class C1DatePicker
        Inherits DatePicker

        Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = Reg(Of C1DatePicker, Boolean)("IsReadOnly", False, Sub(p, v) p.ApplyReadOnly())
        Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = Reg(Of C1DatePicker, CornerRadius)("CornerRadius", New CornerRadius(0))

        Public Property IsReadOnly As Boolean
            Get
                Return CBool(GetValue(IsReadOnlyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsReadOnlyProperty, value)
            End Set
        End Property
        Public Property CornerRadius As CornerRadius
            Get
                Return DirectCast(GetValue(CornerRadiusProperty), CornerRadius)
            End Get
            Set(value As CornerRadius)
                SetValue(CornerRadiusProperty, value)
            End Set
        End Property

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            ApplyReadOnly()
        End Sub

        Private Sub ApplyReadOnly()
            Dim box = TryCast(GetTemplateChild("PART_TextBox"), TextBox)
            If box IsNot Nothing Then box.IsReadOnly = IsReadOnly
        End Sub
    End Class

    ''' <summary>A time box: Value is the time typed (H:mm or H:mm:ss); Nothing when empty.</summary>
    Public Class C1TimeEditor
        Inherits Control

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(TimeSpan?), GetType(C1TimeEditor),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) DirectCast(d, C1TimeEditor).OnValueChanged()))

        Private _text As TextBox

        Friend Event ValidationError As EventHandler(Of DatePickerDateValidationErrorEventArgs)
        Friend Event ValueChanged As EventHandler

        Private Sub OnValueChanged()
            ShowValue()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Sub

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1TimeEditor), New FrameworkPropertyMetadata(GetType(C1TimeEditor)))
            UseTemplate(GetType(C1TimeEditor), El(GetType(TextBox), "PART_Text").Set(VerticalContentAlignmentProperty, VerticalAlignment.Center))
            FocusableProperty.OverrideMetadata(GetType(C1TimeEditor), New FrameworkPropertyMetadata(False))
        End Sub

        Public Property Value As TimeSpan?
            Get
                Return DirectCast(GetValue(ValueProperty), TimeSpan?)
            End Get
            Set(value As TimeSpan?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _text = TryCast(GetTemplateChild("PART_Text"), TextBox)
            If _text Is Nothing Then Return
            AddHandler _text.LostKeyboardFocus, Sub(s, e) ReadText()
            AddHandler _text.KeyDown, Sub(s, e) If e.Key = Key.Enter Then ReadText()
            ShowValue()
        End Sub

        Private Sub ReadText()
            Dim t As String = _text.Text.Trim()
            Dim v As TimeSpan
            If t = "" Then
                Value = Nothing
            ElseIf TimeSpan.TryParse(t, CultureInfo.CurrentCulture, v) AndAlso v >= TimeSpan.Zero AndAlso v < TimeSpan.FromDays(1) Then
                Value = v
            Else
                RaiseEvent ValidationError(Me, New DatePickerDateValidationErrorEventArgs(New FormatException(t), t))
            End If
            ShowValue()
        End Sub

        Private Sub ShowValue()
            If _text IsNot Nothing Then _text.Text = If(Value.HasValue, Value.Value.ToString("hh\:mm\:ss"), "")
        End Sub
    End Class

    ''' <summary>
    ''' A date and time editor: a date picker and a time box (which of the two show follows EditMode);
    ''' DateTime is the value. Text that is no valid date or time raises DateValidationError.
    ''' </summary>
    Public Class C1DateTimePicker
        Inherits Control

        Public Shared ReadOnly DateTimeProperty As DependencyProperty = DependencyProperty.Register("DateTime", GetType(Date?), GetType(C1DateTimePicker),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) DirectCast(d, C1DateTimePicker).ShowValue()))
        Public Shared ReadOnly EditModeProperty As DependencyProperty = Reg(Of C1DateTimePicker, C1DateTimePickerEditMode)("EditMode", C1DateTimePickerEditMode.DateTime, Sub(p, v) p.ShowParts())

        Private _date As DatePicker
        Private _time As C1TimeEditor
        Private _showing As Boolean

        Public Event DateValidationError As EventHandler(Of DatePickerDateValidationErrorEventArgs)

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1DateTimePicker), New FrameworkPropertyMetadata(GetType(C1DateTimePicker)))
            UseTemplate(GetType(C1DateTimePicker), El(GetType(DockPanel)).Add(
                El(GetType(C1TimeEditor), "PART_Time").Set(DockPanel.DockProperty, Dock.Right).Set(WidthProperty, 80.0),
                El(GetType(DatePicker), "PART_Date")))
            FocusableProperty.OverrideMetadata(GetType(C1DateTimePicker), New FrameworkPropertyMetadata(False))
        End Sub

        Public Property DateTime As Date?
            Get
                Return DirectCast(GetValue(DateTimeProperty), Date?)
            End Get
            Set(value As Date?)
                SetValue(DateTimeProperty, value)
            End Set
        End Property
        Public Property EditMode As C1DateTimePickerEditMode
            Get
                Return DirectCast(GetValue(EditModeProperty), C1DateTimePickerEditMode)
            End Get
            Set(value As C1DateTimePickerEditMode)
                SetValue(EditModeProperty, value)
            End Set
        End Property

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _date = TryCast(GetTemplateChild("PART_Date"), DatePicker)
            _time = TryCast(GetTemplateChild("PART_Time"), C1TimeEditor)
            If _date Is Nothing OrElse _time Is Nothing Then Return
            AddHandler _date.SelectedDateChanged, Sub(s, e) ReadParts()
            AddHandler _time.ValueChanged, Sub(s, e) ReadParts()
            AddHandler _date.DateValidationError, Sub(s, e) RaiseEvent DateValidationError(s, e)
            AddHandler _time.ValidationError, Sub(s, e) RaiseEvent DateValidationError(s, e)
            ShowParts()
            ShowValue()
        End Sub

        Private Sub ShowParts()
            If _date Is Nothing Then Return
            _date.Visibility = If(EditMode = C1DateTimePickerEditMode.Time, Visibility.Collapsed, Visibility.Visible)
            _time.Visibility = If(EditMode = C1DateTimePickerEditMode.Date, Visibility.Collapsed, Visibility.Visible)
        End Sub

        ' The parts show DateTime; an edit in either part makes a new DateTime from both.
        Private Sub ShowValue()
            If _date Is Nothing Then Return
            _showing = True
            _date.SelectedDate = If(DateTime.HasValue, DateTime.Value.Date, CType(Nothing, Date?))
            _time.Value = If(DateTime.HasValue, DateTime.Value.TimeOfDay, CType(Nothing, TimeSpan?))
            _showing = False
        End Sub

        Private Sub ReadParts()
            If _showing Then Return
            If Not _date.SelectedDate.HasValue AndAlso Not _time.Value.HasValue Then
                DateTime = Nothing
            Else
                Dim day As Date = If(_date.SelectedDate, If(DateTime, Date.Today).Date)
                DateTime = day.Date + If(EditMode = C1DateTimePickerEditMode.Date, TimeSpan.Zero, If(_time.Value, TimeSpan.Zero))
            End If
        End Sub
    End Class

End Namespace
