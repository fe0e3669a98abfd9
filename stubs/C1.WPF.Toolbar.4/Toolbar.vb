' Stand-in for ComponentOne WPF (C1.WPF.Toolbar.4): C1ToolbarStrip, C1ToolbarButton, C1Separator.
Imports System.Windows.Input
Imports System.Windows.Markup
Imports C1.WPF

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml/toolbar", "C1.WPF.Toolbar")>

Namespace C1.WPF.Toolbar

    ''' <summary>A row of toolbar items.</summary>
    Public Class C1ToolbarStrip
        Inherits ItemsControl
        Private Shared ReadOnly Row As New ItemsPanelTemplate(El(GetType(StackPanel)).Set(StackPanel.OrientationProperty, Orientation.Horizontal))
        Public Sub New()
            ItemsPanel = Row
        End Sub
    End Class

    ''' <summary>A flat button showing LargeImage (or Image) above Header and Content.</summary>
    Public Class C1ToolbarButton
        Inherits Button

        Public Shared ReadOnly HeaderProperty As DependencyProperty = Reg(Of C1ToolbarButton, Object)("Header", Nothing)
        Public Shared ReadOnly ImageProperty As DependencyProperty = Reg(Of C1ToolbarButton, ImageSource)("Image", Nothing, Sub(b, v) b.ShowImage())
        Public Shared ReadOnly LargeImageProperty As DependencyProperty = Reg(Of C1ToolbarButton, ImageSource)("LargeImage", Nothing, Sub(b, v) b.ShowImage())

        Private Shared ReadOnly Highlight As Brush = New SolidColorBrush(Color.FromArgb(&H40, &H33, &H99, &HFF))
        Private _image As Controls.Image

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1ToolbarButton), New FrameworkPropertyMetadata(GetType(C1ToolbarButton)))
            UseTemplate(GetType(C1ToolbarButton), El(GetType(Border), "PART_Border").TemplateBinding(Border.BackgroundProperty, BackgroundProperty).
                TemplateBinding(Border.PaddingProperty, PaddingProperty).Set(Border.CornerRadiusProperty, New CornerRadius(2)).Add(
                    El(GetType(StackPanel)).Set(HorizontalAlignmentProperty, HorizontalAlignment.Center).Set(VerticalAlignmentProperty, VerticalAlignment.Center).Add(
                        El(GetType(Controls.Image), "PART_Image").Set(Controls.Image.StretchProperty, Stretch.Uniform).Set(MaxHeightProperty, 32.0).Set(HorizontalAlignmentProperty, HorizontalAlignment.Center),
                        El(GetType(ContentPresenter)).TemplateBinding(ContentPresenter.ContentProperty, HeaderProperty).Set(HorizontalAlignmentProperty, HorizontalAlignment.Center),
                        El(GetType(ContentPresenter)).TemplateBinding(ContentPresenter.ContentProperty, ContentProperty).Set(HorizontalAlignmentProperty, HorizontalAlignment.Center))))
            BackgroundProperty.OverrideMetadata(GetType(C1ToolbarButton), New FrameworkPropertyMetadata(Brushes.Transparent))
            PaddingProperty.OverrideMetadata(GetType(C1ToolbarButton), New FrameworkPropertyMetadata(New Thickness(3)))
        End Sub

        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property
        Public Property Image As ImageSource
            Get
                Return DirectCast(GetValue(ImageProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(ImageProperty, value)
            End Set
        End Property
        Public Property LargeImage As ImageSource
            Get
                Return DirectCast(GetValue(LargeImageProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(LargeImageProperty, value)
            End Set
        End Property

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _image = TryCast(GetTemplateChild("PART_Image"), Controls.Image)
            ShowImage()
        End Sub

        Private Sub ShowImage()
            If _image Is Nothing Then Return
            _image.Source = If(LargeImage, Image)
            _image.Visibility = If(_image.Source Is Nothing, Visibility.Collapsed, Visibility.Visible)
        End Sub

        Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
            MyBase.OnMouseEnter(e)
            Dim b = TryCast(GetTemplateChild("PART_Border"), Border)
            If b IsNot Nothing Then b.Background = Highlight
        End Sub

        Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
            MyBase.OnMouseLeave(e)
            Dim b = TryCast(GetTemplateChild("PART_Border"), Border)
            If b IsNot Nothing Then b.SetBinding(Border.BackgroundProperty, New Data.Binding("Background") With {.Source = Me})
        End Sub
    End Class

    Public Class C1Separator
        Inherits Separator
    End Class

End Namespace
