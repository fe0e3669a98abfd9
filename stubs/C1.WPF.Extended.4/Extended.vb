' Stand-in for ComponentOne WPF (C1.WPF.Extended.4): C1ColorPicker, CheckBoxDropDown, C1MediaPlayer.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports C1.WPF

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.Extended")>
<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.MediaPlayer")>

Namespace C1.WPF.Extended

    ''' <summary>A button showing SelectedColor; it opens a palette of the named WPF colours to pick from.</summary>
    Public Class C1ColorPicker
        Inherits Control

        Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register("SelectedColor", GetType(Color), GetType(C1ColorPicker),
            New FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) DirectCast(d, C1ColorPicker).OnSelectedColorChanged(DirectCast(e.NewValue, Color))))

        Private _swatch As Border
        Private _popup As Popup

        Public Event SelectedColorChanged As EventHandler(Of PropertyChangedEventArgs(Of Color))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1ColorPicker), New FrameworkPropertyMetadata(GetType(C1ColorPicker)))
            UseTemplate(GetType(C1ColorPicker), El(GetType(Grid)).Add(
                El(GetType(ToggleButton), "PART_Toggle").Set(PaddingProperty, New Thickness(2)).Set(HorizontalContentAlignmentProperty, HorizontalAlignment.Stretch).
                    Set(VerticalContentAlignmentProperty, VerticalAlignment.Stretch).Add(
                        El(GetType(Border), "PART_Swatch").Set(Border.BorderBrushProperty, Brushes.Gray).Set(Border.BorderThicknessProperty, New Thickness(1)).Set(MinWidthProperty, 12.0).Set(MinHeightProperty, 12.0)),
                El(GetType(Popup), "PART_Popup").Set(Popup.StaysOpenProperty, False).Set(Popup.PlacementProperty, PlacementMode.Bottom).Add(
                    El(GetType(Border)).Set(Border.BackgroundProperty, Brushes.White).Set(Border.BorderBrushProperty, Brushes.Gray).Set(Border.BorderThicknessProperty, New Thickness(1)).Add(
                        El(GetType(WrapPanel), "PART_Palette").Set(WidthProperty, 18.0 * 12 + 4).Set(MarginProperty, New Thickness(2))))))
        End Sub

        Public Property SelectedColor As Color
            Get
                Return DirectCast(GetValue(SelectedColorProperty), Color)
            End Get
            Set(value As Color)
                SetValue(SelectedColorProperty, value)
            End Set
        End Property

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            Dim toggle = TryCast(GetTemplateChild("PART_Toggle"), ToggleButton)
            Dim palette = TryCast(GetTemplateChild("PART_Palette"), Panel)
            _swatch = TryCast(GetTemplateChild("PART_Swatch"), Border)
            _popup = TryCast(GetTemplateChild("PART_Popup"), Popup)
            If toggle Is Nothing OrElse palette Is Nothing OrElse _popup Is Nothing Then Return
            _popup.PlacementTarget = toggle
            AddHandler toggle.Checked, Sub(s, e) _popup.IsOpen = True
            AddHandler _popup.Opened, Sub(s, e) toggle.IsHitTestVisible = False
            AddHandler _popup.Closed, Sub(s, e)
                                          toggle.IsChecked = False
                                          toggle.IsHitTestVisible = True
                                      End Sub
            palette.Children.Clear()
            For Each p In GetType(Colors).GetProperties()
                Dim c As Color = DirectCast(p.GetValue(Nothing), Color)
                Dim b As New Button With {.Width = 18, .Height = 18, .Padding = New Thickness(0), .ToolTip = p.Name,
                    .Content = New Border With {.Background = New SolidColorBrush(c), .Width = 14, .Height = 14, .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(0.5)}}
                AddHandler b.Click, Sub(s, e)
                                        SelectedColor = c
                                        _popup.IsOpen = False
                                    End Sub
                palette.Children.Add(b)
            Next
            ShowColor()
        End Sub

        Private Sub OnSelectedColorChanged(newColor As Color)
            ShowColor()
            RaiseEvent SelectedColorChanged(Me, New PropertyChangedEventArgs(Of Color)(newColor))
        End Sub

        Private Sub ShowColor()
            If _swatch IsNot Nothing Then _swatch.Background = New SolidColorBrush(SelectedColor)
        End Sub
    End Class

    ''' <summary>A drop-down of check boxes; NoneItemText is shown while none is ticked.</summary>
    Public Class CheckBoxDropDown
        Inherits C1DropDown

        Public Shared ReadOnly NoneItemTextProperty As DependencyProperty = Reg(Of CheckBoxDropDown, String)("NoneItemText", "", Sub(d, v) If d.Header Is Nothing OrElse TypeOf d.Header Is String Then d.Header = v)

        Public Property NoneItemText As String
            Get
                Return CStr(GetValue(NoneItemTextProperty))
            End Get
            Set(value As String)
                SetValue(NoneItemTextProperty, value)
            End Set
        End Property
    End Class

End Namespace

Namespace C1.WPF.MediaPlayer

    Public Class C1MediaItem
        Public Property MediaSource As Uri
    End Class

    ''' <summary>Plays its Items one after the other, with play, pause and stop buttons.</summary>
    Public Class C1MediaPlayer
        Inherits Control

        Private _media As MediaElement
        Private _current As Integer = -1

        Shared Sub New()
            Dim button = Function(name As String, glyph As Char) El(GetType(Button), name).Set(ContentControl.ContentProperty, CStr(glyph)).Set(WidthProperty, 32.0).Set(MarginProperty, New Thickness(2))
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1MediaPlayer), New FrameworkPropertyMetadata(GetType(C1MediaPlayer)))
            UseTemplate(GetType(C1MediaPlayer), El(GetType(DockPanel)).Set(Panel.BackgroundProperty, Brushes.Black).Add(
                El(GetType(StackPanel)).Set(DockPanel.DockProperty, Dock.Bottom).Set(StackPanel.OrientationProperty, Orientation.Horizontal).
                    Set(HorizontalAlignmentProperty, HorizontalAlignment.Center).Add(button("PART_Play", ChrW(&H25B6)), button("PART_Pause", ChrW(&H2016)), button("PART_Stop", ChrW(&H25A0))),
                El(GetType(MediaElement), "PART_Media").Set(MediaElement.LoadedBehaviorProperty, MediaState.Manual).Set(MediaElement.UnloadedBehaviorProperty, MediaState.Stop)))
        End Sub

        Public Sub New()
            AddHandler Items.CollectionChanged, Sub(s, e) If _current < 0 Then PlayItem(0)
        End Sub

        Public ReadOnly Property Items As New ObservableCollection(Of C1MediaItem)

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _media = TryCast(GetTemplateChild("PART_Media"), MediaElement)
            If _media Is Nothing Then Return
            Dim wire = Sub(name As String, act As Action)
                           Dim b = TryCast(GetTemplateChild(name), ButtonBase)
                           If b IsNot Nothing Then AddHandler b.Click, Sub(s, e) act()
                       End Sub
            wire("PART_Play", AddressOf _media.Play)
            wire("PART_Pause", AddressOf _media.Pause)
            wire("PART_Stop", AddressOf _media.Stop)
            AddHandler _media.MediaEnded, Sub(s, e) PlayItem(_current + 1)
            PlayItem(Math.Max(_current, 0))
        End Sub

        Private Sub PlayItem(index As Integer)
            If _media Is Nothing OrElse index >= Items.Count Then Return
            _current = index
            _media.Source = Items(index).MediaSource
            _media.Play()
        End Sub
    End Class

End Namespace
