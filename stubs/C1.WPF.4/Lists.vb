' Stand-in for ComponentOne WPF (C1.WPF.4): tree view, combo box, list box, tab control, menu list and their items.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Namespace C1.WPF

    ''' <summary>Base of the tree items: an item with a Header and child Items.</summary>
    Public Class C1HierarchicalPresenter
        Inherits TreeViewItem
        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New C1TreeViewItem()
        End Function
    End Class

    Public Class C1TreeViewItem
        Inherits C1HierarchicalPresenter

        ''' <summary>The item this one is a child of; Nothing at the top level.</summary>
        Public ReadOnly Property ParentItem As C1TreeViewItem
            Get
                Return TryCast(ItemsControl.ItemsControlFromItemContainer(Me), C1TreeViewItem)
            End Get
        End Property

        Private Function OwnerTree() As C1TreeView
            Dim p As DependencyObject = ItemsControl.ItemsControlFromItemContainer(Me)
            While p IsNot Nothing AndAlso Not TypeOf p Is C1TreeView
                p = ItemsControl.ItemsControlFromItemContainer(p)
            End While
            Return DirectCast(p, C1TreeView)
        End Function

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            ' A click asks the tree first; SelectionChanging can refuse the new selection.
            If Not e.Handled AndAlso Not IsSelected Then
                Dim tree = OwnerTree()
                If tree IsNot Nothing AndAlso Not tree.AllowSelect(Me) Then
                    e.Handled = True
                    Return
                End If
            End If
            MyBase.OnMouseLeftButtonDown(e)
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            If e.Handled Then Return
            Dim tree = OwnerTree()
            If tree IsNot Nothing Then
                tree.OnItemClick(Me)
                e.Handled = True
            End If
        End Sub
    End Class

    ''' <summary>Data of SelectionChanging: setting Cancel keeps the current selection.</summary>
    Public Class SelectionChangingEventArgs
        Inherits SelectionChangedEventArgs
        Public Sub New(removedItems As IList, addedItems As IList)
            MyBase.New(Selector.SelectionChangedEvent, removedItems, addedItems)
        End Sub
        Public Property Cancel As Boolean
    End Class

    Public Class C1TreeView
        Inherits TreeView

        Public Event SelectionChanged As SelectionChangedEventHandler
        Public Event SelectionChanging As EventHandler(Of SelectionChangingEventArgs)
        Public Event ItemClick As EventHandler(Of SourcedEventArgs)

        ''' <summary>The selected tree item.</summary>
        Public Shadows ReadOnly Property SelectedItem As C1TreeViewItem
            Get
                Dim item As Object = MyBase.SelectedItem
                Return If(TryCast(item, C1TreeViewItem), TryCast(ItemContainerGenerator.ContainerFromItem(item), C1TreeViewItem))
            End Get
        End Property

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New C1TreeViewItem()
        End Function

        Friend Function AllowSelect(item As C1TreeViewItem) As Boolean
            Dim old As Object = MyBase.SelectedItem
            Dim e As New SelectionChangingEventArgs(If(old Is Nothing, New Object() {}, New Object() {old}), New Object() {item})
            RaiseEvent SelectionChanging(Me, e)
            Return Not e.Cancel
        End Function

        Friend Sub OnItemClick(item As C1TreeViewItem)
            RaiseEvent ItemClick(Me, New SourcedEventArgs(item))
        End Sub

        Protected Overrides Sub OnSelectedItemChanged(e As RoutedPropertyChangedEventArgs(Of Object))
            MyBase.OnSelectedItemChanged(e)
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(Selector.SelectionChangedEvent,
                If(e.OldValue Is Nothing, New Object() {}, New Object() {e.OldValue}),
                If(e.NewValue Is Nothing, New Object() {}, New Object() {e.NewValue})))
        End Sub
    End Class

    ''' <summary>
    ''' A combo box. When its items are C1ComboBoxItem controls, SelectedItem is the selected item control.
    ''' SelectedIndexChanged, SelectedItemChanged and SelectedValueChanged report the new values.
    ''' </summary>
    Public Class C1ComboBox
        Inherits ComboBox

        Private _lastIndex As Integer = -1
        Private _lastItem As Object
        Private _lastValue As Object

        Public Event SelectedIndexChanged As EventHandler(Of PropertyChangedEventArgs(Of Integer))
        Public Event SelectedItemChanged As EventHandler(Of PropertyChangedEventArgs(Of Object))
        Public Event SelectedValueChanged As EventHandler(Of PropertyChangedEventArgs(Of Object))

        ''' <summary>Whether typing selects the first item whose text starts with what is typed.</summary>
        Public Property AutoComplete As Boolean
            Get
                Return IsTextSearchEnabled
            End Get
            Set(value As Boolean)
                IsTextSearchEnabled = value
            End Set
        End Property

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New C1ComboBoxItem()
        End Function

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            Dim index As Integer = SelectedIndex, item As Object = SelectedItem, value As Object = SelectedValue
            If index <> _lastIndex Then
                _lastIndex = index
                RaiseEvent SelectedIndexChanged(Me, New PropertyChangedEventArgs(Of Integer)(index))
            End If
            If item IsNot _lastItem Then
                _lastItem = item
                RaiseEvent SelectedItemChanged(Me, New PropertyChangedEventArgs(Of Object)(item))
            End If
            If Not Equals(value, _lastValue) Then
                _lastValue = value
                RaiseEvent SelectedValueChanged(Me, New PropertyChangedEventArgs(Of Object)(value))
            End If
        End Sub
    End Class

    Public Class C1ComboBoxItem
        Inherits ComboBoxItem
    End Class

    Public Class C1ListBox
        Inherits ListBox
        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New C1ListBoxItem()
        End Function
    End Class

    Public Class C1ListBoxItem
        Inherits ListBoxItem
    End Class

    ''' <summary>
    ''' A tab control; with ShowSingleTab False the tab strip is hidden while there is only one tab. SelectionChanged
    ''' reports only its own tab changes (not those of lists and combo boxes on its pages).
    ''' </summary>
    Public Class C1TabControl
        Inherits TabControl

        Public Shadows Event SelectionChanged As SelectionChangedEventHandler

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            RaiseEvent SelectionChanged(Me, e)
        End Sub

        Public Shared ReadOnly ShowSingleTabProperty As DependencyProperty = Reg(Of C1TabControl, Boolean)("ShowSingleTab", True, Sub(t, v) t.UpdateStrip())

        Public Property ShowSingleTab As Boolean
            Get
                Return CBool(GetValue(ShowSingleTabProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowSingleTabProperty, value)
            End Set
        End Property

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New C1TabItem()
        End Function

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            UpdateStrip()
        End Sub

        Protected Overrides Sub OnItemsChanged(e As Specialized.NotifyCollectionChangedEventArgs)
            MyBase.OnItemsChanged(e)
            UpdateStrip()
        End Sub

        Private Sub UpdateStrip()
            Dim strip = TryCast(GetTemplateChild("HeaderPanel"), UIElement)
            If strip IsNot Nothing Then strip.Visibility = If(Not ShowSingleTab AndAlso Items.Count = 1, Visibility.Collapsed, Visibility.Visible)
        End Sub
    End Class

    Public Class C1TabItem
        Inherits TabItem
    End Class

    ''' <summary>A vertical menu; ItemClick names the C1MenuItem clicked.</summary>
    Public Class C1MenuList
        Inherits Menu

        Private Shared ReadOnly VerticalPanel As New ItemsPanelTemplate(New FrameworkElementFactory(GetType(StackPanel)))

        Public Sub New()
            IsMainMenu = False
            ItemsPanel = VerticalPanel
        End Sub

        Public Event ItemClick As EventHandler(Of SourcedEventArgs)

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New C1MenuItem()
        End Function

        Friend Sub OnItemClick(item As C1MenuItem)
            RaiseEvent ItemClick(Me, New SourcedEventArgs(item))
        End Sub
    End Class

    ''' <summary>A menu item; Click (with the item as Source) is raised on the item and on its C1MenuList.</summary>
    Public Class C1MenuItem
        Inherits MenuItem

        Public Shared ReadOnly HeaderForegroundProperty As DependencyProperty = Reg(Of C1MenuItem, Brush)("HeaderForeground", Nothing, Sub(m, v) m.Foreground = v)
        Public Shared ReadOnly HighlightedBackgroundProperty As DependencyProperty = Reg(Of C1MenuItem, Brush)("HighlightedBackground", Nothing)

        Private _normalBackground As Brush

        Public Shadows Event Click As EventHandler(Of SourcedEventArgs)

        Public Property HeaderForeground As Brush
            Get
                Return DirectCast(GetValue(HeaderForegroundProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(HeaderForegroundProperty, value)
            End Set
        End Property
        Public Property HighlightedBackground As Brush
            Get
                Return DirectCast(GetValue(HighlightedBackgroundProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(HighlightedBackgroundProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseEvent Click(Me, New SourcedEventArgs(Me))
            Dim list = TryCast(ItemsControl.ItemsControlFromItemContainer(Me), C1MenuList)
            If list IsNot Nothing Then list.OnItemClick(Me)
        End Sub

        Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
            MyBase.OnMouseEnter(e)
            If HighlightedBackground IsNot Nothing Then
                _normalBackground = Background
                Background = HighlightedBackground
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
            MyBase.OnMouseLeave(e)
            If HighlightedBackground IsNot Nothing Then Background = _normalBackground
        End Sub
    End Class

    Public Class C1Separator
        Inherits Separator
    End Class

    Public Class C1WrapPanel
        Inherits WrapPanel
    End Class

End Namespace
