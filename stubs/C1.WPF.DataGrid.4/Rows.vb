' Stand-in for ComponentOne WPF (C1.WPF.DataGrid.4): rows, cells, presenters, ranges, lengths, enums and event data.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports System.Windows.Markup
Imports W = System.Windows.Controls

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.DataGrid")>
<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.DataGrid.Summaries")>
<Assembly: InternalsVisibleTo("C1.WPF.DataGrid.Filters.4")>

Namespace C1.WPF.DataGrid

    Public Enum DataGridUnitType
        Auto
        Pixel
        Star
    End Enum

    ''' <summary>A column width: Auto, pixels or a share of the free space ("2*"); XAML reads "Auto", "80", "*".</summary>
    <TypeConverter(GetType(DataGridLengthConverter))>
    Public Structure DataGridLength
        Public Sub New(value As Double)
            Me.New(value, DataGridUnitType.Pixel)
        End Sub
        Public Sub New(value As Double, type As DataGridUnitType)
            Me.Value = value
            UnitType = type
        End Sub
        Public ReadOnly Property Value As Double
        Public ReadOnly Property UnitType As DataGridUnitType
        Public Shared ReadOnly Property Auto As New DataGridLength(1, DataGridUnitType.Auto)

        Friend Function ToWpf() As W.DataGridLength
            Select Case UnitType
                Case DataGridUnitType.Pixel : Return New W.DataGridLength(Value)
                Case DataGridUnitType.Star : Return New W.DataGridLength(Value, W.DataGridLengthUnitType.Star)
                Case Else : Return W.DataGridLength.Auto
            End Select
        End Function
        Friend Shared Function FromWpf(l As W.DataGridLength) As DataGridLength
            If l.IsStar Then Return New DataGridLength(l.Value, DataGridUnitType.Star)
            If l.IsAbsolute Then Return New DataGridLength(l.Value)
            Return Auto
        End Function
    End Structure

    Public Class DataGridLengthConverter
        Inherits TypeConverter
        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse sourceType Is GetType(Double) OrElse sourceType Is GetType(Integer)
        End Function
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim s As String = TryCast(value, String)
            If s Is Nothing Then Return New DataGridLength(Convert.ToDouble(value, CultureInfo.InvariantCulture))
            s = s.Trim()
            If s.Equals("Auto", StringComparison.OrdinalIgnoreCase) Then Return DataGridLength.Auto
            If s.EndsWith("*") Then Return New DataGridLength(If(s = "*", 1, Double.Parse(s.TrimEnd("*"c), CultureInfo.InvariantCulture)), DataGridUnitType.Star)
            Return New DataGridLength(Double.Parse(s, CultureInfo.InvariantCulture))
        End Function
    End Class

    <Flags>
    Public Enum DataGridHeadersVisibility
        None = 0
        Column = 1
        Row = 2
        BottomRight = 4
        All = 7
    End Enum

    Public Enum DataGridSelectionMode
        None
        SingleCell
        SingleRow
        SingleColumn
        SingleRange
        MultiRow
        MultiColumn
        MultiRange
    End Enum

    ''' <summary>What a click selects: the cell or the whole row.</summary>
    Public Enum DataGridSelectionSpan
        Cell
        Row
    End Enum

    Public Enum DataGridGridLinesVisibility
        None
        Horizontal
        Vertical
        All
    End Enum

    Public Enum DataGridFilterCombination
        None
        [And]
        [Or]
    End Enum

    Public Enum DataGridDateTimeColumnEditMode
        DateAndTime
        DateOnly
        TimeOnly
    End Enum

    ''' <summary>A column filter (the type FilterOpened names).</summary>
    Public Interface IDataGridFilter
    End Interface

    ''' <summary>A row of the grid: DataItem is the bound item (Nothing for top and bottom rows).</summary>
    Public Class DataGridRow
        Friend Grid As C1DataGrid
        Private _visibility As Visibility = Visibility.Visible
        Private _header As DataGridRowHeaderPresenter
        Private _presenter As DataGridRowPresenter
        Private ReadOnly _cellPresenters As New Dictionary(Of DataGridColumn, DataGridCellPresenter)
        Private ReadOnly _cells As New Dictionary(Of DataGridColumn, DataGridCell)

        Public Sub New()
        End Sub
        Friend Sub New(grid As C1DataGrid, item As Object)
            Me.Grid = grid
            DataItem = item
        End Sub

        Public ReadOnly Property DataItem As Object
        ''' <summary>Position in the grid's Rows (top rows first, then the data rows, then the bottom rows).</summary>
        Public ReadOnly Property Index As Integer
            Get
                If Grid Is Nothing Then Return -1
                Grid.EnsureRows()
                Return IndexValue
            End Get
        End Property
        Friend Property IndexValue As Integer = -1

        ''' <summary>The row header (its Content is shown left of the row).</summary>
        Public ReadOnly Property HeaderPresenter As DataGridRowHeaderPresenter
            Get
                If _header Is Nothing Then _header = New DataGridRowHeaderPresenter()
                Return _header
            End Get
        End Property

        ''' <summary>The row on screen; Nothing while the row is scrolled out of view.</summary>
        Public Property Presenter As DataGridRowPresenter
            Get
                Return _presenter
            End Get
            Friend Set(value As DataGridRowPresenter)
                _presenter = value
                If value IsNot Nothing Then value.Visibility = _visibility
            End Set
        End Property

        Public Property Visibility As Visibility
            Get
                Return _visibility
            End Get
            Set(value As Visibility)
                _visibility = value
                If _presenter IsNot Nothing Then _presenter.Visibility = value
            End Set
        End Property

        Friend Function Cell(column As DataGridColumn) As DataGridCell
            Dim c As DataGridCell = Nothing
            If Not _cells.TryGetValue(column, c) Then
                c = New DataGridCell(Me, column)
                _cells(column) = c
            End If
            Return c
        End Function

        Friend Property CellPresenter(column As DataGridColumn) As DataGridCellPresenter
            Get
                Dim p As DataGridCellPresenter = Nothing
                _cellPresenters.TryGetValue(column, p)
                Return p
            End Get
            Set(value As DataGridCellPresenter)
                _cellPresenters(column) = value
            End Set
        End Property
    End Class

    Public Class DataGridRowCollection
        Inherits Collection(Of DataGridRow)
        Friend Sub Reset(rows As IEnumerable(Of DataGridRow))
            Items.Clear()
            For Each r In rows
                Items.Add(r)
            Next
        End Sub
    End Class

    Public Class DataGridCell
        Friend Sub New(row As DataGridRow, column As DataGridColumn)
            Me.Row = row
            Me.Column = column
        End Sub
        Public ReadOnly Property Row As DataGridRow
        Public ReadOnly Property Column As DataGridColumn
        ''' <summary>The cell on screen; Nothing while it is scrolled out of view.</summary>
        Public ReadOnly Property Presenter As DataGridCellPresenter
            Get
                Return Row.CellPresenter(Column)
            End Get
        End Property
        ''' <summary>The value the column's binding reads from the row's item.</summary>
        Public ReadOnly Property Value As Object
            Get
                Return Column.GetCellValue(Row.DataItem)
            End Get
        End Property
    End Class

    Public Class DataGridCellsRange
        Public Sub New(cell As DataGridCell)
            Me.New(cell, cell)
        End Sub
        Public Sub New(topLeftCell As DataGridCell, bottomRightCell As DataGridCell)
            Me.TopLeftCell = topLeftCell
            Me.BottomRightCell = bottomRightCell
        End Sub
        Public ReadOnly Property TopLeftCell As DataGridCell
        Public ReadOnly Property BottomRightCell As DataGridCell
    End Class

    Public Class DataGridCellsRangeCollection
        Friend Sub New(rows As IList(Of DataGridRow))
            Me.Rows = rows
        End Sub
        ''' <summary>The rows the ranges cover.</summary>
        Public ReadOnly Property Rows As IList(Of DataGridRow)
    End Class

    Public Class DataGridSelection
        Private ReadOnly _grid As C1DataGrid
        Friend Sub New(grid As C1DataGrid)
            _grid = grid
        End Sub
        Public ReadOnly Property SelectedRows As IList(Of DataGridRow)
            Get
                Return _grid.SelectedItems.Select(Function(i) _grid.RowFor(i)).Where(Function(r) r IsNot Nothing).ToList()
            End Get
        End Property
        ''' <summary>Selected cells row by row, in column order.</summary>
        Public ReadOnly Property SelectedCells As IList(Of DataGridCell)
            Get
                Return _grid.SelectedCellList()
            End Get
        End Property
    End Class

    Public Class DataGridViewport
        Private ReadOnly _grid As C1DataGrid
        Friend Sub New(grid As C1DataGrid)
            _grid = grid
        End Sub
        ''' <summary>The data rows as shown, without the top and bottom rows (a summary row is one): each DataItem is a bound item.</summary>
        Public ReadOnly Property Rows As IList(Of DataGridRow)
            Get
                Return _grid.Rows.Skip(_grid.TopRows.Count).Take(_grid.Rows.Count - _grid.TopRows.Count - _grid.BottomRows.Count).ToList()
            End Get
        End Property
    End Class

    ''' <summary>The content of one cell on screen; Content is the element the column made for the row.</summary>
    Public Class DataGridCellPresenter
        Inherits ContentControl
        Friend Sub New(row As DataGridRow, column As DataGridColumn)
            Me.Row = row
            Me.Column = column
            Focusable = False
            VerticalContentAlignment = VerticalAlignment.Center
            HorizontalContentAlignment = HorizontalAlignment.Stretch
        End Sub
        Public ReadOnly Property Row As DataGridRow
        Public ReadOnly Property Column As DataGridColumn
        Public ReadOnly Property Cell As DataGridCell
            Get
                Return Row.Cell(Column)
            End Get
        End Property
    End Class

    Public Class DataGridRowHeaderPresenter
        Inherits ContentControl
    End Class

    ''' <summary>A row on screen. MouseLeftButtonDown reaches handlers even after a cell has handled the click.</summary>
    Public Class DataGridRowPresenter
        Inherits W.DataGridRow
        Public Shadows Custom Event MouseLeftButtonDown As MouseButtonEventHandler
            AddHandler(value As MouseButtonEventHandler)
                [AddHandler](UIElement.MouseLeftButtonDownEvent, value, True)
            End AddHandler
            RemoveHandler(value As MouseButtonEventHandler)
                [RemoveHandler](UIElement.MouseLeftButtonDownEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As MouseButtonEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event
    End Class

    Public Class DataGridRowEventArgs
        Inherits EventArgs
        Public Sub New(row As DataGridRow)
            Me.Row = row
        End Sub
        Public ReadOnly Property Row As DataGridRow
    End Class

    Public Class DataGridColumnEventArgs
        Inherits EventArgs
        Public Sub New(column As DataGridColumn)
            Me.Column = column
        End Sub
        Public ReadOnly Property Column As DataGridColumn
    End Class

    Public Class DataGridCellEventArgs
        Inherits EventArgs
        Public Sub New(cell As DataGridCell)
            Me.Cell = cell
        End Sub
        Public ReadOnly Property Cell As DataGridCell
    End Class

    ''' <summary>Data of BeginningEdit (the program's handler reads none).</summary>
    Public Class DataGridBeginningEditEventArgs
        Inherits EventArgs
    End Class

    Public Class DataGridBeganEditEventArgs
        Inherits EventArgs
        Public Sub New(row As DataGridRow, column As DataGridColumn, editingElement As FrameworkElement)
            Me.Row = row
            Me.Column = column
            Me.EditingElement = editingElement
        End Sub
        Public ReadOnly Property Row As DataGridRow
        Public ReadOnly Property Column As DataGridColumn
        ''' <summary>The editor the column made (a TextBox, a CheckBox, the root of CellEditingTemplate).</summary>
        Public ReadOnly Property EditingElement As FrameworkElement
    End Class

    ''' <summary>Data of FilterOpened (the program's handlers read none).</summary>
    Public Class DataGridColumnValueEventArgs(Of T)
        Inherits EventArgs
    End Class

    Public Class DataGridGroupChangedEventArgs
        Inherits EventArgs
        Public Sub New(groupedColumns As DataGridColumn())
            Me.GroupedColumns = groupedColumns
        End Sub
        ''' <summary>The columns the rows are now grouped by, outermost first.</summary>
        Public ReadOnly Property GroupedColumns As DataGridColumn()
    End Class

    ''' <summary>MergingCells: each Merge joins a range of cells (the ranges are kept in MergedRanges).</summary>
    Public Class DataGridMergingCellsEventArgs
        Inherits EventArgs
        Private ReadOnly _merged As List(Of DataGridCellsRange)
        Friend Sub New(merged As List(Of DataGridCellsRange))
            _merged = merged
        End Sub
        Public Sub Merge(range As DataGridCellsRange)
            If range IsNot Nothing Then _merged.Add(range)
        End Sub
    End Class

    Public Class DataGridSelectionChangedEventArgs
        Inherits EventArgs
        Public Sub New(addedRanges As DataGridCellsRangeCollection)
            Me.AddedRanges = addedRanges
        End Sub
        Public ReadOnly Property AddedRanges As DataGridCellsRangeCollection
    End Class

End Namespace

Namespace C1.WPF.DataGrid.Summaries
    ''' <summary>A bottom row for column totals (no totals are computed; the row can be shown or hidden).</summary>
    Public Class DataGridSummaryRow
        Inherits C1.WPF.DataGrid.DataGridRow
    End Class
End Namespace
