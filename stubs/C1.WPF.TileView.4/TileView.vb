' Stand-in for ComponentOne WPF (C1.WPF.TileView.4): C1TileView and C1TileViewItem.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports C1.WPF

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.TileView")>

Namespace C1.WPF.TileView

    ''' <summary>Where the other tiles go while one is maximized: before it (Near) or after it (Far).</summary>
    Public Enum TileViewPanelAlignment
        Near
        Far
    End Enum

    ''' <summary>
    ''' Tiles in a grid. While MaximizedIndex names a tile it takes most of the room and the others line up
    ''' beside it; MaximizedIndexChanged reports the change.
    ''' </summary>
    Public Class C1TileView
        Inherits ItemsControl

        Public Shared ReadOnly MaximizedIndexProperty As DependencyProperty = Reg(Of C1TileView, Integer)("MaximizedIndex", -1, Sub(t, v) t.OnMaximizedIndexChanged())
        Public Shared ReadOnly CanMaximizeProperty As DependencyProperty = Reg(Of C1TileView, Boolean)("CanMaximize", True)
        Public Shared ReadOnly ExpandSingleTileProperty As DependencyProperty = Reg(Of C1TileView, Boolean)("ExpandSingleTile", False, Sub(t, v) t.Relayout())
        Public Shared ReadOnly ItemsPanelAlignmentProperty As DependencyProperty = Reg(Of C1TileView, TileViewPanelAlignment)("ItemsPanelAlignment", TileViewPanelAlignment.Far, Sub(t, v) t.Relayout())
        Public Shared ReadOnly GroupHeaderPaneVisibleProperty As DependencyProperty = Reg(Of C1TileView, Visibility)("GroupHeaderPaneVisible", Visibility.Visible)

        Friend Panel As TilePanel

        Private Shared ReadOnly Tiles As New ItemsPanelTemplate(New FrameworkElementFactory(GetType(TilePanel)))
        Public Sub New()
            ItemsPanel = Tiles
        End Sub

        Public Event MaximizedIndexChanged As EventHandler(Of PropertyChangedEventArgs(Of Integer))

        Public Property MaximizedIndex As Integer
            Get
                Return CInt(GetValue(MaximizedIndexProperty))
            End Get
            Set(value As Integer)
                SetValue(MaximizedIndexProperty, value)
            End Set
        End Property
        Public Property CanMaximize As Boolean
            Get
                Return CBool(GetValue(CanMaximizeProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanMaximizeProperty, value)
            End Set
        End Property
        Public Property ExpandSingleTile As Boolean
            Get
                Return CBool(GetValue(ExpandSingleTileProperty))
            End Get
            Set(value As Boolean)
                SetValue(ExpandSingleTileProperty, value)
            End Set
        End Property
        Public Property ItemsPanelAlignment As TileViewPanelAlignment
            Get
                Return DirectCast(GetValue(ItemsPanelAlignmentProperty), TileViewPanelAlignment)
            End Get
            Set(value As TileViewPanelAlignment)
                SetValue(ItemsPanelAlignmentProperty, value)
            End Set
        End Property
        Public Property GroupHeaderPaneVisible As Visibility
            Get
                Return DirectCast(GetValue(GroupHeaderPaneVisibleProperty), Visibility)
            End Get
            Set(value As Visibility)
                SetValue(GroupHeaderPaneVisibleProperty, value)
            End Set
        End Property

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is C1TileViewItem
        End Function
        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New C1TileViewItem()
        End Function

        Private Sub OnMaximizedIndexChanged()
            Relayout()
            RaiseEvent MaximizedIndexChanged(Me, New PropertyChangedEventArgs(Of Integer)(MaximizedIndex))
        End Sub

        Friend Sub Relayout()
            If Panel IsNot Nothing Then Panel.InvalidateMeasure()
        End Sub

        ''' <summary>Maximizes the tile, or restores the grid when it is the maximized one.</summary>
        Friend Sub ToggleMaximized(item As C1TileViewItem)
            Dim i As Integer = ItemContainerGenerator.IndexFromContainer(item)
            If i >= 0 Then MaximizedIndex = If(MaximizedIndex = i, -1, i)
        End Sub
    End Class

    ''' <summary>A tile: a header bar (with a maximize button) over the content.</summary>
    Public Class C1TileViewItem
        Inherits C1HeaderedContentControl

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1TileViewItem), New FrameworkPropertyMetadata(GetType(C1TileViewItem)))
            UseTemplate(GetType(C1TileViewItem), El(GetType(Border)).Set(Border.BorderBrushProperty, Brushes.LightSlateGray).Set(Border.BorderThicknessProperty, New Thickness(1)).
                Set(MarginProperty, New Thickness(2)).TemplateBinding(Border.BackgroundProperty, BackgroundProperty).Add(El(GetType(DockPanel)).Add(
                    El(GetType(DockPanel)).Set(DockPanel.DockProperty, Dock.Top).Set(Panel.BackgroundProperty, New SolidColorBrush(Color.FromRgb(&HE4, &HE9, &HF0))).Add(
                        El(GetType(Button), "PART_Maximize").Set(DockPanel.DockProperty, Dock.Right).Set(ContentControl.ContentProperty, ChrW(&H25A1).ToString()).
                            Set(WidthProperty, 24.0).Set(BorderThicknessProperty, New Thickness(0)).Set(BackgroundProperty, Brushes.Transparent),
                        El(GetType(ContentPresenter)).TemplateBinding(ContentPresenter.ContentProperty, HeaderProperty).TemplateBinding(ContentPresenter.ContentTemplateProperty, HeaderTemplateProperty).
                            Set(MarginProperty, New Thickness(6, 2, 6, 2)).Set(VerticalAlignmentProperty, VerticalAlignment.Center)),
                    El(GetType(ContentPresenter)).TemplateBinding(ContentPresenter.ContentProperty, ContentProperty).TemplateBinding(ContentPresenter.ContentTemplateProperty, ContentTemplateProperty))))
        End Sub

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            Dim button = TryCast(GetTemplateChild("PART_Maximize"), ButtonBase)
            Dim view = TryCast(ItemsControl.ItemsControlFromItemContainer(Me), C1TileView)
            If button Is Nothing Then Return
            If view IsNot Nothing AndAlso Not view.CanMaximize Then button.Visibility = Visibility.Collapsed
            AddHandler button.Click, Sub(s, e)
                                         Dim v = TryCast(ItemsControl.ItemsControlFromItemContainer(Me), C1TileView)
                                         If v IsNot Nothing AndAlso v.CanMaximize Then v.ToggleMaximized(Me)
                                     End Sub
        End Sub
    End Class

    ''' <summary>Lays the tiles out: a grid, or the maximized tile with the others in a column beside it.</summary>
    Friend Class TilePanel
        Inherits Panel

        Private Function Layout(size As Size) As Rect()
            Dim view = TryCast(ItemsControl.GetItemsOwner(Me), C1TileView)
            If view IsNot Nothing Then view.Panel = Me
            Dim n As Integer = InternalChildren.Count
            Dim w As Double = If(Double.IsInfinity(size.Width), 800, size.Width), h As Double = If(Double.IsInfinity(size.Height), 600, size.Height)
            Dim rects(n - 1) As Rect
            If n = 0 Then Return rects
            Dim m As Integer = If(view Is Nothing, -1, view.MaximizedIndex)
            If m >= 0 AndAlso m < n AndAlso n > 1 Then
                Dim side As Double = Math.Min(Math.Max(w * 0.2, 120), w / 2)
                Dim far As Boolean = view.ItemsPanelAlignment = TileViewPanelAlignment.Far
                Dim k As Integer = 0
                For i As Integer = 0 To n - 1
                    If i = m Then
                        rects(i) = New Rect(If(far, 0, side), 0, w - side, h)
                    Else
                        rects(i) = New Rect(If(far, w - side, 0), k * h / (n - 1), side, h / (n - 1))
                        k += 1
                    End If
                Next
            ElseIf n = 1 OrElse (m >= 0 AndAlso m < n) Then
                rects(0) = New Rect(0, 0, w, h)
            Else
                Dim cols As Integer = CInt(Math.Ceiling(Math.Sqrt(n))), rows As Integer = CInt(Math.Ceiling(n / cols))
                For i As Integer = 0 To n - 1
                    rects(i) = New Rect((i Mod cols) * w / cols, (i \ cols) * h / rows, w / cols, h / rows)
                Next
            End If
            Return rects
        End Function

        Protected Overrides Function MeasureOverride(availableSize As Size) As Size
            Dim rects = Layout(availableSize)
            For i As Integer = 0 To rects.Length - 1
                InternalChildren(i).Measure(rects(i).Size)
            Next
            Return New Size(If(Double.IsInfinity(availableSize.Width), 800, availableSize.Width), If(Double.IsInfinity(availableSize.Height), 600, availableSize.Height))
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            Dim rects = Layout(finalSize)
            For i As Integer = 0 To rects.Length - 1
                InternalChildren(i).Arrange(rects(i))
            Next
            Return finalSize
        End Function
    End Class

End Namespace
