' Stand-in for ComponentOne WPF (C1.WPF.C1Chart.4): the chart's data (category names and series values), kept as given; the chart still draws only its placeholder.
Imports System.Collections.ObjectModel

Namespace C1.WPF.C1Chart

    ''' <summary>One series: its name and its values, one per category.</summary>
    Public Class DataSeries
        Public Property Label As String
        Public Property ValuesSource As IEnumerable
    End Class

    ''' <summary>The data of a chart: the category names and the series.</summary>
    Public Class ChartData
        Public Property ItemNames As IEnumerable
        Public ReadOnly Property Children As New ObservableCollection(Of DataSeries)
    End Class

    Partial Public Class C1Chart
        Public ReadOnly Property Data As New ChartData
    End Class

End Namespace
