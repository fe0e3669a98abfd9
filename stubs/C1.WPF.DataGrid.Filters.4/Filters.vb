' Stand-in for ComponentOne WPF (C1.WPF.DataGrid.Filters.4): C1FullTextSearchBehavior.
Imports System.Windows.Markup
Imports C1.WPF
Imports C1.WPF.DataGrid

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.DataGrid.Filters")>

Namespace C1.WPF.DataGrid.Filters

    ''' <summary>
    ''' Attached to a C1DataGrid (FullTextSearchBehavior): the grid shows only the rows with Filter in the text
    ''' of one of their visible columns (any case); an empty Filter shows all rows.
    ''' </summary>
    Public Class C1FullTextSearchBehavior
        Inherits DependencyObject

        Public Shared ReadOnly FullTextSearchBehaviorProperty As DependencyProperty = DependencyProperty.RegisterAttached("FullTextSearchBehavior",
            GetType(C1FullTextSearchBehavior), GetType(C1FullTextSearchBehavior), New PropertyMetadata(Nothing, AddressOf Attached))
        Public Shared ReadOnly FilterProperty As DependencyProperty = Reg(Of C1FullTextSearchBehavior, String)("Filter", "", Sub(b, v) b.Apply())

        Private _grid As C1DataGrid

        Public Shared Function GetFullTextSearchBehavior(element As DependencyObject) As C1FullTextSearchBehavior
            Return DirectCast(element.GetValue(FullTextSearchBehaviorProperty), C1FullTextSearchBehavior)
        End Function
        Public Shared Sub SetFullTextSearchBehavior(element As DependencyObject, value As C1FullTextSearchBehavior)
            element.SetValue(FullTextSearchBehaviorProperty, value)
        End Sub

        Public Property Filter As String
            Get
                Return CStr(GetValue(FilterProperty))
            End Get
            Set(value As String)
                SetValue(FilterProperty, value)
            End Set
        End Property

        Private Shared Sub Attached(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim old = TryCast(e.OldValue, C1FullTextSearchBehavior)
            If old IsNot Nothing AndAlso old._grid IsNot Nothing Then
                old._grid.FullTextFilter = ""
                old._grid = Nothing
            End If
            Dim behavior = TryCast(e.NewValue, C1FullTextSearchBehavior)
            If behavior Is Nothing Then Return
            behavior._grid = TryCast(d, C1DataGrid)
            behavior.Apply()
        End Sub

        Private Sub Apply()
            If _grid IsNot Nothing Then _grid.FullTextFilter = Filter
        End Sub
    End Class

End Namespace
