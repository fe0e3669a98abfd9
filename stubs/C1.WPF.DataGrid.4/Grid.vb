' Stand-in for ComponentOne WPF (C1.WPF.DataGrid.4): C1DataGrid, a data grid over ItemsSource built on WPF's DataGrid.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports C1.WPF
Imports W = System.Windows.Controls

Namespace C1.WPF.DataGrid

    ''' <summary>
    ''' A data grid over ItemsSource: its items are the bound items themselves (rows of a table, DataRowViews ...).
    ''' Rows lists top rows, one row per item as shown (sorted, filtered) and bottom rows. With AutoGenerateColumns
    ''' it adds, beside its own columns, one column per property of the items that none of them shows. Columns with
    ''' CanUserFilter get a filter box in their header; a C1FullTextSearchBehavior filters on all columns. With
    ''' CanUserGroup a group bar above the rows takes column headers dragged onto it and groups the rows by them.
    ''' </summary>
    Public Class C1DataGrid
        Inherits Control

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = Reg(Of C1DataGrid, IEnumerable)("ItemsSource", Nothing, Sub(g, v) g.OnItemsSourceChanged(v))
        Public Shared ReadOnly AutoGenerateColumnsProperty As DependencyProperty = Reg(Of C1DataGrid, Boolean)("AutoGenerateColumns", True, Sub(g, v) g.GenerateColumns())
        Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = Reg(Of C1DataGrid, Boolean)("IsReadOnly", False, Sub(g, v) g.ApplyReadOnly())
        Public Shared ReadOnly CanUserEditRowsProperty As DependencyProperty = Reg(Of C1DataGrid, Boolean)("CanUserEditRows", True, Sub(g, v) g.ApplyReadOnly())
        Public Shared ReadOnly CanUserAddRowsProperty As DependencyProperty = Reg(Of C1DataGrid, Boolean)("CanUserAddRows", False, Sub(g, v) g.Inner.CanUserAddRows = v)

        Friend ReadOnly Inner As InnerGrid
        Private ReadOnly _rows As New DataGridRowCollection()
        Private _rowMap As New Dictionary(Of Object, DataGridRow)(ReferenceComparer.Instance)
        Private _rowsDirty As Boolean = True
        Private _fullText As String = ""
        Private _selectionMode As DataGridSelectionMode = DataGridSelectionMode.MultiRow
        Private _headersVisibility As DataGridHeadersVisibility = DataGridHeadersVisibility.All
        Private _gridLines As DataGridGridLinesVisibility = DataGridGridLinesVisibility.All
        Private _headerBackground As Brush
        Private _isLoading As Boolean
        Private Const GroupFormat As String = "C1DataGridColumn"
        Private ReadOnly _groupBar As New Border With {.Visibility = Visibility.Collapsed, .AllowDrop = True, .MinHeight = 30, .Padding = New Thickness(4),
            .Background = Brushes.WhiteSmoke, .BorderBrush = Brushes.LightGray, .BorderThickness = New Thickness(0, 0, 0, 1)}
        Private ReadOnly _groupItems As New WrapPanel With {.VerticalAlignment = VerticalAlignment.Center}
        Private _grouped As DataGridColumn() = {}
        Private _dragHeader As Object, _dragStart As Point
        Friend ReadOnly MergedRanges As New List(Of DataGridCellsRange)

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1DataGrid), New FrameworkPropertyMetadata(GetType(C1DataGrid)))
        End Sub

        Public Sub New()
            Inner = New InnerGrid(Me) With {.AutoGenerateColumns = False, .CanUserAddRows = False, .EnableRowVirtualization = True}
            Columns = New DataGridColumnCollection(Me)
            Viewport = New DataGridViewport(Me)
            Selection = New DataGridSelection(Me)
            AddLogicalChild(Inner)
            AddVisualChild(Inner)
            _groupBar.Child = _groupItems
            AddLogicalChild(_groupBar)
            AddVisualChild(_groupBar)
            AddHandler _groupBar.DragOver, Sub(s, e)
                                               e.Effects = If(e.Data.GetDataPresent(GroupFormat), DragDropEffects.Move, DragDropEffects.None)
                                               e.Handled = True
                                           End Sub
            AddHandler _groupBar.Drop, Sub(s, e)
                                           Dim col = TryCast(e.Data.GetData(GroupFormat), DataGridColumn)
                                           If col IsNot Nothing AndAlso Not _grouped.Contains(col) Then GroupBy(_grouped.Concat({col}).ToArray())
                                       End Sub
            ShowGroups()
            IsTabStop = False
            ApplySelectionMode()
            ApplyHeaderStyle()
            AddHandler DirectCast(Inner.Items, Specialized.INotifyCollectionChanged).CollectionChanged, Sub(s, e) _rowsDirty = True
            AddHandler Inner.LoadingRow, AddressOf InnerLoadingRow
            AddHandler Inner.UnloadingRow, AddressOf InnerUnloadingRow
            AddHandler Inner.SelectionChanged, AddressOf InnerSelectionChanged
            AddHandler Inner.SelectedCellsChanged, AddressOf InnerSelectedCellsChanged
            AddHandler Inner.BeginningEdit, AddressOf InnerBeginningEdit
            AddHandler Inner.PreparingCellForEdit, AddressOf InnerPreparingCellForEdit
            AddHandler Inner.RowEditEnding, AddressOf InnerRowEditEnding
            AddHandler Inner.Sorting, Sub(s, e) _rowsDirty = True
        End Sub

#Region "Events"
        Public Event BeganEdit As EventHandler(Of DataGridBeganEditEventArgs)
        Public Event BeginningEdit As EventHandler(Of DataGridBeginningEditEventArgs)
        Public Event CommittedRowEdit As EventHandler(Of DataGridRowEventArgs)
        Public Event FilterOpened As EventHandler(Of DataGridColumnValueEventArgs(Of IDataGridFilter))
        Public Event GroupChanged As EventHandler(Of DataGridGroupChangedEventArgs)
        Public Event LoadedCellPresenter As EventHandler(Of DataGridCellEventArgs)
        Public Event LoadedColumnHeaderPresenter As EventHandler(Of DataGridColumnEventArgs)
        Public Event LoadedRowHeaderPresenter As EventHandler(Of DataGridRowEventArgs)
        Public Event LoadedRowPresenter As EventHandler(Of DataGridRowEventArgs)
        Public Event MergingCells As EventHandler(Of DataGridMergingCellsEventArgs)
        Public Event SelectionChanged As EventHandler(Of DataGridSelectionChangedEventArgs)

        Private _keyDown As KeyEventHandler
        ''' <summary>Keys pressed in the grid, offered to these handlers before the grid acts on them.</summary>
        Public Shadows Custom Event KeyDown As KeyEventHandler
            AddHandler(value As KeyEventHandler)
                _keyDown = DirectCast([Delegate].Combine(_keyDown, value), KeyEventHandler)
            End AddHandler
            RemoveHandler(value As KeyEventHandler)
                _keyDown = DirectCast([Delegate].Remove(_keyDown, value), KeyEventHandler)
            End RemoveHandler
            RaiseEvent(sender As Object, e As KeyEventArgs)
                If _keyDown IsNot Nothing Then _keyDown(sender, e)
            End RaiseEvent
        End Event
#End Region

#Region "Properties"
        Public Property ItemsSource As IEnumerable
            Get
                Return DirectCast(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
        Public Property AutoGenerateColumns As Boolean
            Get
                Return CBool(GetValue(AutoGenerateColumnsProperty))
            End Get
            Set(value As Boolean)
                SetValue(AutoGenerateColumnsProperty, value)
            End Set
        End Property
        Public Property IsReadOnly As Boolean
            Get
                Return CBool(GetValue(IsReadOnlyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsReadOnlyProperty, value)
            End Set
        End Property
        Public Property CanUserEditRows As Boolean
            Get
                Return CBool(GetValue(CanUserEditRowsProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanUserEditRowsProperty, value)
            End Set
        End Property
        Public Property CanUserAddRows As Boolean
            Get
                Return CBool(GetValue(CanUserAddRowsProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanUserAddRowsProperty, value)
            End Set
        End Property
        Public Property CanUserRemoveRows As Boolean
            Get
                Return Inner.CanUserDeleteRows
            End Get
            Set(value As Boolean)
                Inner.CanUserDeleteRows = value
            End Set
        End Property
        Public Property CanUserReorderColumns As Boolean
            Get
                Return Inner.CanUserReorderColumns
            End Get
            Set(value As Boolean)
                Inner.CanUserReorderColumns = value
            End Set
        End Property
        Public Property CanUserResizeColumns As Boolean
            Get
                Return Inner.CanUserResizeColumns
            End Get
            Set(value As Boolean)
                Inner.CanUserResizeColumns = value
            End Set
        End Property
        Public Property CanUserResizeRows As Boolean
            Get
                Return Inner.CanUserResizeRows
            End Get
            Set(value As Boolean)
                Inner.CanUserResizeRows = value
            End Set
        End Property
        Public Property CanUserSort As Boolean
            Get
                Return Inner.CanUserSortColumns
            End Get
            Set(value As Boolean)
                Inner.CanUserSortColumns = value
            End Set
        End Property
        Public Property CanUserSortColumns As Boolean
            Get
                Return Inner.CanUserSortColumns
            End Get
            Set(value As Boolean)
                Inner.CanUserSortColumns = value
            End Set
        End Property
        ''' <summary>Whether column headers offer a filter box.</summary>
        Public Property CanUserFilter As Boolean
            Get
                Return _canUserFilter
            End Get
            Set(value As Boolean)
                _canUserFilter = value
                For Each c In Columns
                    c.Inner.Header = HeaderContent(c)
                Next
            End Set
        End Property
        Private _canUserFilter As Boolean
        ''' <summary>Whether the group bar is shown, which groups the rows by the column headers dragged onto it.</summary>
        Public Property CanUserGroup As Boolean
            Get
                Return _groupBar.Visibility = Visibility.Visible
            End Get
            Set(value As Boolean)
                _groupBar.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
                InvalidateMeasure()
            End Set
        End Property
        Public Property ShowGroupPanel As Boolean
        Public Property GroupByHeaderVisibility As Visibility
        Public Property GroupHeaderVisibility As Visibility
        ''' <summary>How the column filters combine: And (all must match) or Or (one must match).</summary>
        Public Property FiltersCombination As DataGridFilterCombination
            Get
                Return _filtersCombination
            End Get
            Set(value As DataGridFilterCombination)
                _filtersCombination = value
                ApplyFilter()
            End Set
        End Property
        Private _filtersCombination As DataGridFilterCombination = DataGridFilterCombination.And
        Public Property ColumnHeaderHeight As Double
            Get
                Return Inner.ColumnHeaderHeight
            End Get
            Set(value As Double)
                Inner.ColumnHeaderHeight = value
            End Set
        End Property
        Public Property RowHeaderActualWidth As Double
            Get
                Return Inner.RowHeaderActualWidth
            End Get
            Set(value As Double)
                Inner.RowHeaderWidth = value
            End Set
        End Property
        Public Property ColumnWidth As DataGridLength
            Get
                Return DataGridLength.FromWpf(Inner.ColumnWidth)
            End Get
            Set(value As DataGridLength)
                Inner.ColumnWidth = value.ToWpf()
            End Set
        End Property
        ''' <summary>Whether the last column takes the width left over (kept; the stand-in does not act on it).</summary>
        Public Property ColumnWidthLastGrow As Boolean = True
        Public Property FrozenColumnCount As Integer
            Get
                Return Inner.FrozenColumnCount
            End Get
            Set(value As Integer)
                Inner.FrozenColumnCount = value
            End Set
        End Property
        Public Property AlternatingRowBackground As Brush
            Get
                Return Inner.AlternatingRowBackground
            End Get
            Set(value As Brush)
                Inner.AlternatingRowBackground = value
            End Set
        End Property
        Public Property CurrentCellBackground As Brush
        Public Property HeaderBackground As Brush
            Get
                Return _headerBackground
            End Get
            Set(value As Brush)
                _headerBackground = value
                ApplyHeaderStyle()
            End Set
        End Property
        Public Property ClipboardCopyMode As W.DataGridClipboardCopyMode
            Get
                Return Inner.ClipboardCopyMode
            End Get
            Set(value As W.DataGridClipboardCopyMode)
                Inner.ClipboardCopyMode = value
            End Set
        End Property
        ''' <summary>Lines of text a cell shows at most (text beyond is cut off).</summary>
        Public Property MaxLines As Integer
            Get
                Return _maxLines
            End Get
            Set(value As Integer)
                _maxLines = value
                Inner.RowHeight = If(value > 0, value * (FontSize * 1.4) + 4, Double.NaN)
            End Set
        End Property
        Private _maxLines As Integer
        Public Property SelectionSpan As DataGridSelectionSpan
        Public Property ShowSort As Boolean = True
        Public Property TargetNullValue As Object
        Public Property GridLinesVisibility As DataGridGridLinesVisibility
            Get
                Return _gridLines
            End Get
            Set(value As DataGridGridLinesVisibility)
                _gridLines = value
                Inner.GridLinesVisibility = CType(CInt(value), W.DataGridGridLinesVisibility)
            End Set
        End Property
        Public Property HeadersVisibility As DataGridHeadersVisibility
            Get
                Return _headersVisibility
            End Get
            Set(value As DataGridHeadersVisibility)
                _headersVisibility = value
                Inner.HeadersVisibility = CType(CInt(value And DataGridHeadersVisibility.Column) Or CInt(value And DataGridHeadersVisibility.Row), W.DataGridHeadersVisibility)
            End Set
        End Property
        Public Property SelectionMode As DataGridSelectionMode
            Get
                Return _selectionMode
            End Get
            Set(value As DataGridSelectionMode)
                _selectionMode = value
                ApplySelectionMode()
            End Set
        End Property
        ''' <summary>While True the grid shows the wait cursor.</summary>
        Public Property IsLoading As Boolean
            Get
                Return _isLoading
            End Get
            Set(value As Boolean)
                _isLoading = value
                Cursor = If(value, Cursors.Wait, Nothing)
            End Set
        End Property

        Public ReadOnly Property Columns As DataGridColumnCollection
        Public ReadOnly Property TopRows As New DataGridRowCollection()
        Public ReadOnly Property BottomRows As New DataGridRowCollection()
        Public ReadOnly Property Viewport As DataGridViewport
        Public ReadOnly Property Selection As DataGridSelection

        ''' <summary>Top rows, one row per item as shown, bottom rows.</summary>
        Public ReadOnly Property Rows As DataGridRowCollection
            Get
                EnsureRows()
                Return _rows
            End Get
        End Property

        ''' <summary>The view of the items (sorting, filtering, grouping).</summary>
        Public ReadOnly Property DataSourceView As ICollectionView
            Get
                Return If(Inner.ItemsSource Is Nothing, Nothing, CollectionViewSource.GetDefaultView(Inner.ItemsSource))
            End Get
        End Property

        Public ReadOnly Property SelectedItem As Object
            Get
                If Inner.SelectedItem IsNot Nothing Then Return Inner.SelectedItem
                If Inner.SelectedCells.Count > 0 Then Return Inner.SelectedCells(0).Item
                Return Nothing
            End Get
        End Property

        ''' <summary>The selected items (of selected rows or cells), in the order shown.</summary>
        Public ReadOnly Property SelectedItems As IList(Of Object)
            Get
                Dim picked As New HashSet(Of Object)(ReferenceComparer.Instance)
                For Each i In Inner.SelectedItems
                    picked.Add(i)
                Next
                For Each c In Inner.SelectedCells
                    picked.Add(c.Item)
                Next
                Return Inner.Items.Cast(Of Object)().Where(Function(i) picked.Contains(i)).ToList()
            End Get
        End Property

        ''' <summary>Index in Rows of the selected row; -1 when none.</summary>
        Public Property SelectedIndex As Integer
            Get
                Dim item = SelectedItem
                If item Is Nothing Then Return -1
                Dim i As Integer = Inner.Items.IndexOf(item)
                Return If(i < 0, -1, i + TopRows.Count)
            End Get
            Set(value As Integer)
                Dim i As Integer = value - TopRows.Count
                If i < 0 OrElse i >= Inner.Items.Count Then
                    Inner.UnselectAll()
                    If Inner.SelectionUnit <> W.DataGridSelectionUnit.FullRow Then Inner.UnselectAllCells()
                Else
                    Inner.SelectedIndex = i
                    If Inner.SelectionUnit <> W.DataGridSelectionUnit.FullRow AndAlso Columns.Count > 0 Then
                        Inner.CurrentCell = New W.DataGridCellInfo(Inner.Items(i), Inner.Columns(0))
                    End If
                End If
            End Set
        End Property

        Public Property CurrentCell As DataGridCell
            Get
                Dim info = Inner.CurrentCell
                Dim col = TryCast(info.Column, CellColumn)
                Dim row = RowFor(info.Item)
                Return If(col Is Nothing OrElse row Is Nothing, Nothing, row.Cell(col.Owner))
            End Get
            Set(value As DataGridCell)
                If value Is Nothing Then Return
                Inner.CurrentCell = New W.DataGridCellInfo(value.Row.DataItem, value.Column.Inner)
            End Set
        End Property

        ''' <summary>The column of the current cell (the first column while there is none).</summary>
        Public ReadOnly Property CurrentColumn As DataGridColumn
            Get
                Dim col = TryCast(Inner.CurrentColumn, CellColumn)
                If col IsNot Nothing Then Return col.Owner
                Return Columns.FirstOrDefault(Function(c) c.Visibility = Visibility.Visible)
            End Get
        End Property

        Default Public ReadOnly Property Item(row As Integer, column As Integer) As DataGridCell
            Get
                Return GetCell(row, column)
            End Get
        End Property
#End Region

#Region "Methods"
        Public Function GetCell(row As Integer, column As Integer) As DataGridCell
            EnsureRows()
            If row < 0 OrElse row >= _rows.Count OrElse column < 0 OrElse column >= Columns.Count Then Return Nothing
            Return _rows(row).Cell(Columns(column))
        End Function

        Public Function BeginEdit() As Boolean
            Return Inner.BeginEdit()
        End Function

        Public Function EndEdit() As Boolean
            Return Inner.CommitEdit(W.DataGridEditingUnit.Row, True)
        End Function

        Public Function EndEditRow(commit As Boolean) As Boolean
            If commit Then Return Inner.CommitEdit(W.DataGridEditingUnit.Row, True)
            Return Inner.CancelEdit(W.DataGridEditingUnit.Row)
        End Function

        ''' <summary>Groups the rows by the given columns (none: ungroups).</summary>
        Public Sub GroupBy(ParamArray columns As DataGridColumn())
            Dim used = If(columns, {}).Where(Function(c) c IsNot Nothing).ToArray()
            Dim view = Inner.Items
            view.GroupDescriptions.Clear()
            For Each c In used
                view.GroupDescriptions.Add(New PropertyGroupDescription(If(String.IsNullOrEmpty(c.SortMemberPath), c.Name, c.SortMemberPath)))
            Next
            If used.Length > 0 AndAlso Inner.GroupStyle.Count = 0 Then
                Dim header As New FrameworkElementFactory(GetType(TextBlock))
                header.SetBinding(TextBlock.TextProperty, New Binding("Name"))
                header.SetValue(TextBlock.FontWeightProperty, FontWeights.Bold)
                header.SetValue(TextBlock.MarginProperty, New Thickness(4, 2, 4, 2))
                Inner.GroupStyle.Add(New GroupStyle With {.HeaderTemplate = New DataTemplate With {.VisualTree = header}})
            End If
            _rowsDirty = True
            _grouped = used
            ShowGroups()
            RaiseEvent GroupChanged(Me, New DataGridGroupChangedEventArgs(used))
        End Sub

        ''' <summary>The group bar: a hint, or the grouping columns, each with a button that takes it out of the grouping.</summary>
        Private Sub ShowGroups()
            _groupItems.Children.Clear()
            If _grouped.Length = 0 Then _groupItems.Children.Add(New TextBlock With {.Text = "Drag a column header here to group by that column", .Foreground = Brushes.Gray})
            For Each c In _grouped
                Dim col = c
                Dim remove As New Button With {.Content = ChrW(&HD7), .Padding = New Thickness(3, 0, 3, 0), .Margin = New Thickness(4, 0, 0, 0), .Focusable = False}
                AddHandler remove.Click, Sub(s, e) GroupBy(_grouped.Where(Function(x) x IsNot col).ToArray())
                Dim item As New StackPanel With {.Orientation = Orientation.Horizontal}
                item.Children.Add(New TextBlock With {.Text = If(col.Header, col.Name)?.ToString(), .VerticalAlignment = VerticalAlignment.Center})
                item.Children.Add(remove)
                _groupItems.Children.Add(New Border With {.Child = item, .Background = Brushes.White, .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1), .Padding = New Thickness(6, 2, 4, 2), .Margin = New Thickness(0, 0, 6, 0)})
            Next
        End Sub

        ''' <summary>A column header dragged with the group bar shown goes to the bar.</summary>
        Private Sub HeaderMouseMove(sender As Object, e As MouseEventArgs)
            If Not CanUserGroup OrElse sender IsNot _dragHeader OrElse e.LeftButton <> MouseButtonState.Pressed Then Return
            Dim moved = e.GetPosition(Me) - _dragStart
            If Math.Abs(moved.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(moved.Y) < SystemParameters.MinimumVerticalDragDistance Then Return
            _dragHeader = Nothing
            Dim header = DirectCast(sender, DataGridColumnHeader)
            Dim col = TryCast(header.Column, CellColumn)
            If col Is Nothing Then Return
            DragDrop.DoDragDrop(header, New DataObject(GroupFormat, col.Owner), DragDropEffects.Move)
            header.ReleaseMouseCapture()
            e.Handled = True
        End Sub

        ''' <summary>Shows the items again (reloadData also re-reads the item list).</summary>
        Public Sub Refresh(reloadData As Boolean)
            Inner.CommitEdit(W.DataGridEditingUnit.Row, True)
            Inner.Items.Refresh()
            _rowsDirty = True
        End Sub

        ''' <summary>Scrolls the selected row into view.</summary>
        Public Sub ScrollIntoView()
            Dim item = SelectedItem
            If item IsNot Nothing Then Inner.ScrollIntoView(item)
        End Sub
#End Region

#Region "Rows, cells and values"
        Friend Sub EnsureRows()
            If Not _rowsDirty Then Return
            _rowsDirty = False
            Dim map As New Dictionary(Of Object, DataGridRow)(ReferenceComparer.Instance)
            Dim list As New List(Of DataGridRow)(TopRows)
            For Each it As Object In Inner.Items
                If it Is CollectionView.NewItemPlaceholder OrElse TypeOf it Is CollectionViewGroup Then Continue For
                Dim r As DataGridRow = Nothing
                If Not map.TryGetValue(it, r) AndAlso Not _rowMap.TryGetValue(it, r) Then r = New DataGridRow(Me, it)
                map(it) = r
                list.Add(r)
            Next
            list.AddRange(BottomRows)
            For i As Integer = 0 To list.Count - 1
                list(i).Grid = Me
                list(i).IndexValue = i
            Next
            _rowMap = map
            _rows.Reset(list)
        End Sub

        Friend Function RowFor(item As Object) As DataGridRow
            If item Is Nothing Then Return Nothing
            EnsureRows()
            Dim r As DataGridRow = Nothing
            _rowMap.TryGetValue(item, r)
            Return r
        End Function

        Friend Function SelectedCellList() As IList(Of DataGridCell)
            Dim cells As New List(Of DataGridCell)
            If Inner.SelectionUnit = W.DataGridSelectionUnit.FullRow Then
                For Each r In Selection.SelectedRows
                    cells.AddRange(Columns.Where(Function(c) c.Visibility = Visibility.Visible).OrderBy(Function(c) c.Inner.DisplayIndex).Select(Function(c) r.Cell(c)))
                Next
            Else
                For Each info In Inner.SelectedCells
                    Dim r = RowFor(info.Item), col = TryCast(info.Column, CellColumn)
                    If r IsNot Nothing AndAlso col IsNot Nothing Then cells.Add(r.Cell(col.Owner))
                Next
            End If
            Return cells
        End Function

        ''' <summary>Makes the presenter of a cell (editing: with the column's editor, when it has one).</summary>
        Friend Function MakeCell(column As DataGridColumn, item As Object, editing As Boolean) As FrameworkElement
            Dim row = RowFor(item)
            Dim p As New DataGridCellPresenter(If(row, New DataGridRow(Me, item)), column)
            If item Is CollectionView.NewItemPlaceholder Then Return p
            p.DataContext = item
            Dim content As FrameworkElement = If(editing, column.CreateEditor(item), Nothing)
            p.Content = If(content, column.CreateContent(item))
            If row IsNot Nothing Then row.CellPresenter(column) = p
            If Not editing AndAlso row IsNot Nothing Then RaiseEvent LoadedCellPresenter(Me, New DataGridCellEventArgs(row.Cell(column)))
            Return p
        End Function

        Private NotInheritable Class Probe
            Inherits DependencyObject
            Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(Probe))
        End Class

        ''' <summary>The value a binding path ("[COL]", "Name", "A.B") reads from item.</summary>
        Friend Shared Function Eval(item As Object, path As String) As Object
            If item Is Nothing OrElse String.IsNullOrEmpty(path) Then Return Nothing
            If path.StartsWith("[") AndAlso path.IndexOf("]"c) = path.Length - 1 Then
                Dim obj As Object = item
                Try
                    Return obj(path.Substring(1, path.Length - 2))
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            If path.IndexOfAny({"."c, "["c, "("c}) < 0 Then
                Dim pd = TypeDescriptor.GetProperties(item).Find(path, False)
                Return If(pd Is Nothing, Nothing, pd.GetValue(item))
            End If
            Dim p As New Probe()
            BindingOperations.SetBinding(p, Probe.ValueProperty, New Binding(path) With {.Source = item, .Mode = BindingMode.OneTime})
            Return p.GetValue(Probe.ValueProperty)
        End Function
#End Region

#Region "Filtering"
        ''' <summary>Text every shown row must contain in one of its columns (set by C1FullTextSearchBehavior).</summary>
        Friend Property FullTextFilter As String
            Get
                Return _fullText
            End Get
            Set(value As String)
                _fullText = If(value, "")
                ApplyFilter()
            End Set
        End Property

        Private Shared Function CellText(column As DataGridColumn, item As Object) As String
            Dim b = TryCast(column, DataGridBoundColumn)
            Dim v = If(b Is Nothing, Nothing, Eval(item, column.FilterMemberPath))
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            If b IsNot Nothing AndAlso Not String.IsNullOrEmpty(b.Format) AndAlso TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(b.Format, Nothing)
            Return v.ToString()
        End Function

        Friend Sub ApplyFilter()
            Dim filtered = Columns.Where(Function(c) c.FilterText <> "").ToArray()
            Dim text As String = _fullText
            Dim useOr As Boolean = FiltersCombination = DataGridFilterCombination.Or
            Dim view = Inner.Items
            If Not view.CanFilter Then Return
            Inner.CommitEdit(W.DataGridEditingUnit.Row, True)
            If filtered.Length = 0 AndAlso text = "" Then
                view.Filter = Nothing
            Else
                view.Filter = Function(item)
                                  Dim has = Function(c As DataGridColumn, t As String) CellText(c, item).IndexOf(t, StringComparison.CurrentCultureIgnoreCase) >= 0
                                  If text <> "" AndAlso Not Columns.Any(Function(c) c.Visibility = Visibility.Visible AndAlso has(c, text)) Then Return False
                                  If filtered.Length = 0 Then Return True
                                  Return If(useOr, filtered.Any(Function(c) has(c, c.FilterText)), filtered.All(Function(c) has(c, c.FilterText)))
                              End Function
            End If
            _rowsDirty = True
        End Sub

        ''' <summary>The header of a column: its Header, with a filter box behind a button when filtering is on.</summary>
        Friend Function HeaderContent(column As DataGridColumn) As Object
            If Not (CanUserFilter AndAlso column.CanUserFilter AndAlso TypeOf column Is DataGridBoundColumn) Then Return column.Header
            Dim box As New TextBox With {.Width = 140, .Text = column.FilterText}
            Dim popup As New Popup With {.StaysOpen = False, .Child = New Border With {.Child = box, .Background = Brushes.White, .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1), .Padding = New Thickness(4)}}
            Dim button As New ToggleButton With {.Content = ChrW(&H25BE), .Padding = New Thickness(2, 0, 2, 0), .Margin = New Thickness(4, 0, 0, 0), .Focusable = False}
            popup.PlacementTarget = button
            button.SetBinding(ToggleButton.IsCheckedProperty, New Binding("IsOpen") With {.Source = popup, .Mode = BindingMode.TwoWay})
            AddHandler popup.Opened, Sub(s, e)
                                         RaiseEvent FilterOpened(Me, New DataGridColumnValueEventArgs(Of IDataGridFilter)())
                                         box.Focus()
                                     End Sub
            AddHandler box.TextChanged, Sub(s, e)
                                            column.FilterText = box.Text
                                            button.FontWeight = If(box.Text = "", FontWeights.Normal, FontWeights.Bold)
                                            ApplyFilter()
                                        End Sub
            Dim panel As New DockPanel With {.LastChildFill = True}
            DockPanel.SetDock(button, Dock.Right)
            panel.Children.Add(button)
            panel.Children.Add(popup)
            panel.Children.Add(New ContentPresenter With {.Content = column.Header, .VerticalAlignment = VerticalAlignment.Center})
            Return panel
        End Function
#End Region

#Region "Inner grid"
        Friend Sub ColumnsChanged()
            For Each c In Columns
                c.Inner.Header = HeaderContent(c)
            Next
            _rowsDirty = True
        End Sub

        Private Sub OnItemsSourceChanged(value As IEnumerable)
            Inner.CommitEdit(W.DataGridEditingUnit.Row, True)
            Dim listSource = TryCast(value, IListSource)
            Inner.ItemsSource = If(listSource IsNot Nothing, listSource.GetList(), value)
            _rowsDirty = True
            GenerateColumns()
            ApplyFilter()
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(AddressOf MergeCells))
        End Sub

        ''' <summary>One column per property of the items (of the list, or of the first item) that no column of the grid's own shows.</summary>
        Private Sub GenerateColumns()
            For Each c In Columns.Where(Function(x) x.AutoGenerated).ToList()
                Columns.Remove(c)
            Next
            If Not AutoGenerateColumns OrElse Inner.ItemsSource Is Nothing Then Return
            Dim shown As New HashSet(Of String)(Columns.OfType(Of DataGridBoundColumn)().Select(Function(c) If(c.Path, "").Trim("["c, "]"c)), StringComparer.OrdinalIgnoreCase)
            Dim props As PropertyDescriptorCollection = Nothing
            Dim typed = TryCast(Inner.ItemsSource, ITypedList)
            Dim first As Object = Nothing
            If typed IsNot Nothing Then
                props = typed.GetItemProperties(Nothing)
            Else
                first = Inner.ItemsSource.Cast(Of Object)().FirstOrDefault()
                If first IsNot Nothing AndAlso Not TypeOf first Is String AndAlso Not first.GetType().IsPrimitive Then props = TypeDescriptor.GetProperties(first)
            End If
            If props Is Nothing Then Return
            Dim indexed As Boolean = typed IsNot Nothing OrElse TypeOf first Is ICustomTypeDescriptor
            For Each pd As PropertyDescriptor In props
                If shown.Contains(pd.Name) Then Continue For
                Dim t As Type = If(Nullable.GetUnderlyingType(pd.PropertyType), pd.PropertyType)
                Dim col As DataGridBoundColumn
                If t Is GetType(Boolean) Then
                    col = New DataGridCheckBoxColumn()
                ElseIf t Is GetType(Date) Then
                    col = New DataGridDateTimeColumn()
                ElseIf TypeEx.IsNumeric(t) Then
                    col = New DataGridNumericColumn()
                Else
                    col = New DataGridTextColumn()
                End If
                col.Header = pd.Name
                col.Binding = New Binding(If(indexed, "[" & pd.Name & "]", pd.Name))
                col.IsReadOnly = pd.IsReadOnly
                col.AutoGenerated = True
                Columns.Add(col)
            Next
        End Sub

        Private Sub MergeCells()
            MergedRanges.Clear()
            RaiseEvent MergingCells(Me, New DataGridMergingCellsEventArgs(MergedRanges))
        End Sub

        Private Sub ApplyReadOnly()
            Inner.IsReadOnly = IsReadOnly OrElse Not CanUserEditRows
        End Sub

        Private Sub ApplySelectionMode()
            Select Case _selectionMode
                Case DataGridSelectionMode.SingleCell, DataGridSelectionMode.SingleColumn
                    Inner.SelectionMode = W.DataGridSelectionMode.Single : Inner.SelectionUnit = W.DataGridSelectionUnit.Cell
                Case DataGridSelectionMode.SingleRange, DataGridSelectionMode.MultiColumn, DataGridSelectionMode.MultiRange
                    Inner.SelectionMode = W.DataGridSelectionMode.Extended : Inner.SelectionUnit = W.DataGridSelectionUnit.CellOrRowHeader
                Case DataGridSelectionMode.MultiRow
                    Inner.SelectionMode = W.DataGridSelectionMode.Extended : Inner.SelectionUnit = W.DataGridSelectionUnit.FullRow
                Case Else
                    Inner.SelectionMode = W.DataGridSelectionMode.Single : Inner.SelectionUnit = W.DataGridSelectionUnit.FullRow
            End Select
        End Sub

        Private Sub ApplyHeaderStyle()
            Dim st As New Style(GetType(DataGridColumnHeader))
            If _headerBackground IsNot Nothing Then st.Setters.Add(New Setter(BackgroundProperty, _headerBackground))
            st.Setters.Add(New EventSetter(PreviewMouseLeftButtonDownEvent, New MouseButtonEventHandler(Sub(s, e)
                                                                                                            _dragHeader = s
                                                                                                            _dragStart = e.GetPosition(Me)
                                                                                                        End Sub)))
            st.Setters.Add(New EventSetter(PreviewMouseLeftButtonUpEvent, New MouseButtonEventHandler(Sub(s, e) _dragHeader = Nothing)))
            st.Setters.Add(New EventSetter(PreviewMouseMoveEvent, New MouseEventHandler(AddressOf HeaderMouseMove)))
            st.Setters.Add(New EventSetter(LoadedEvent, New RoutedEventHandler(Sub(s, e)
                                                                                   Dim col = TryCast(DirectCast(s, DataGridColumnHeader).Column, CellColumn)
                                                                                   If col Is Nothing Then Return
                                                                                   col.Owner.HeaderPresenterValue = DirectCast(s, DataGridColumnHeader)
                                                                                   RaiseEvent LoadedColumnHeaderPresenter(Me, New DataGridColumnEventArgs(col.Owner))
                                                                               End Sub)))
            Inner.ColumnHeaderStyle = st
        End Sub

        Private Sub InnerLoadingRow(sender As Object, e As W.DataGridRowEventArgs)
            Dim row = RowFor(e.Row.Item)
            If row Is Nothing Then Return
            row.Presenter = TryCast(e.Row, DataGridRowPresenter)
            e.Row.Header = row.HeaderPresenter
            RaiseEvent LoadedRowPresenter(Me, New DataGridRowEventArgs(row))
            RaiseEvent LoadedRowHeaderPresenter(Me, New DataGridRowEventArgs(row))
        End Sub

        Private Sub InnerUnloadingRow(sender As Object, e As W.DataGridRowEventArgs)
            Dim row = RowFor(e.Row.Item)
            If row IsNot Nothing AndAlso row.Presenter Is e.Row Then row.Presenter = Nothing
            e.Row.Header = Nothing
        End Sub

        Private Function RowsOf(items As IList) As DataGridCellsRangeCollection
            Return New DataGridCellsRangeCollection(items.Cast(Of Object)().Select(Function(i) RowFor(i)).Where(Function(r) r IsNot Nothing).ToList())
        End Function

        Private Sub InnerSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If e.OriginalSource IsNot Inner Then Return
            e.Handled = True
            RaiseEvent SelectionChanged(Me, New DataGridSelectionChangedEventArgs(RowsOf(e.AddedItems)))
        End Sub

        Private Sub InnerSelectedCellsChanged(sender As Object, e As W.SelectedCellsChangedEventArgs)
            If Inner.SelectionUnit = W.DataGridSelectionUnit.FullRow Then Return
            RaiseEvent SelectionChanged(Me, New DataGridSelectionChangedEventArgs(RowsOf(e.AddedCells.Select(Function(c) c.Item).Distinct().ToList())))
        End Sub

        Private Sub InnerBeginningEdit(sender As Object, e As W.DataGridBeginningEditEventArgs)
            If TypeOf e.Column Is CellColumn Then RaiseEvent BeginningEdit(Me, New DataGridBeginningEditEventArgs())
        End Sub

        Private Sub InnerPreparingCellForEdit(sender As Object, e As W.DataGridPreparingCellForEditEventArgs)
            Dim col = TryCast(e.Column, CellColumn)
            Dim editor = TryCast(TryCast(e.EditingElement, DataGridCellPresenter)?.Content, FrameworkElement)
            If col Is Nothing OrElse editor Is Nothing Then Return
            RaiseEvent BeganEdit(Me, New DataGridBeganEditEventArgs(RowFor(e.Row.Item), col.Owner, editor))
            ' A click that starts editing a check box also ticks it (after BeganEdit, so its handlers see the change).
            Dim box = TryCast(editor, CheckBox)
            If box IsNot Nothing AndAlso TypeOf e.EditingEventArgs Is MouseButtonEventArgs Then box.IsChecked = Not (box.IsChecked = True)
        End Sub

        Private Sub InnerRowEditEnding(sender As Object, e As W.DataGridRowEditEndingEventArgs)
            If e.EditAction <> W.DataGridEditAction.Commit Then Return
            Dim row = RowFor(e.Row.Item)
            If row IsNot Nothing Then Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub() RaiseEvent CommittedRowEdit(Me, New DataGridRowEventArgs(row))))
        End Sub

        Friend Sub OnInnerKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is BackgroundProperty Then Inner.Background = Background
            If e.Property Is BorderBrushProperty Then Inner.BorderBrush = BorderBrush
            If e.Property Is BorderThicknessProperty Then Inner.BorderThickness = BorderThickness
        End Sub

        Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnGotKeyboardFocus(e)
            If e.NewFocus Is Me Then Inner.Focus()
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 2
            End Get
        End Property
        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return If(index = 0, CType(Inner, Visual), _groupBar)
        End Function
        Protected Overrides ReadOnly Property LogicalChildren As IEnumerator
            Get
                Return New Object() {Inner, _groupBar}.GetEnumerator()
            End Get
        End Property
        ''' <summary>The group bar (when shown) on top, the rows below it.</summary>
        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            _groupBar.Measure(New Size(constraint.Width, Double.PositiveInfinity))
            Dim bar = _groupBar.DesiredSize.Height
            Inner.Measure(New Size(constraint.Width, Math.Max(0, constraint.Height - bar)))
            Return New Size(Math.Max(Inner.DesiredSize.Width, _groupBar.DesiredSize.Width), Inner.DesiredSize.Height + bar)
        End Function
        Protected Overrides Function ArrangeOverride(arrangeBounds As Size) As Size
            Dim bar = _groupBar.DesiredSize.Height
            _groupBar.Arrange(New Rect(0, 0, arrangeBounds.Width, bar))
            Inner.Arrange(New Rect(0, bar, arrangeBounds.Width, Math.Max(0, arrangeBounds.Height - bar)))
            Return arrangeBounds
        End Function
#End Region
    End Class

    ''' <summary>The WPF data grid inside C1DataGrid.</summary>
    Friend Class InnerGrid
        Inherits W.DataGrid
        Private ReadOnly _owner As C1DataGrid
        Public Sub New(owner As C1DataGrid)
            _owner = owner
        End Sub
        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DataGridRowPresenter()
        End Function
        ''' <summary>KeyDown handlers of the C1DataGrid run first; a key they handle, or with which they move the selection, is not acted on again.</summary>
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            Dim before As Integer = SelectedIndex
            _owner.OnInnerKeyDown(e)
            If Not e.Handled AndAlso SelectedIndex = before Then MyBase.OnKeyDown(e)
        End Sub
    End Class

    Friend NotInheritable Class ReferenceComparer
        Implements IEqualityComparer(Of Object)
        Public Shared ReadOnly Instance As New ReferenceComparer()
        Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return x Is y
        End Function
        Public Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

End Namespace
