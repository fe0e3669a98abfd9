' Stand-in for ComponentOne WPF (C1.WPF.C1Chart.4): C1Chart draws only a frame with its two axes (no chart renderer).
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.C1Chart")>

Namespace C1.WPF.C1Chart

    ''' <summary>Settings of one axis.</summary>
    Public Class Axis
        Friend Chart As C1Chart
        Private _foreground As Brush = Brushes.Black

        ''' <summary>Angle of the axis labels, in degrees (kept; the placeholder draws no labels).</summary>
        Public Property AnnoAngle As Double
        Public Property Foreground As Brush
            Get
                Return _foreground
            End Get
            Set(value As Brush)
                _foreground = value
                Chart?.Changed()
            End Set
        End Property
        ''' <summary>Width of the grid lines (kept; the placeholder draws no grid).</summary>
        Public Property MajorGridStrokeThickness As Double
    End Class

    Public Class ChartView
        Friend Sub New(chart As C1Chart)
            AxisX = New Axis With {.Chart = chart}
            AxisY = New Axis With {.Chart = chart}
        End Sub
        Public ReadOnly Property AxisX As Axis
        Public ReadOnly Property AxisY As Axis
    End Class

    ''' <summary>A chart placeholder: a frame with the X and Y axes in their colours.</summary>
    Public Class C1Chart
        Inherits Control

        Private _updating As Integer

        Public Sub New()
            View = New ChartView(Me)
            MinHeight = 40
            MinWidth = 40
        End Sub

        Public ReadOnly Property View As ChartView

        Public Sub BeginUpdate()
            _updating += 1
        End Sub

        Public Sub EndUpdate()
            _updating = Math.Max(0, _updating - 1)
            Changed()
        End Sub

        Friend Sub Changed()
            If _updating = 0 Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim r As New Rect(0, 0, ActualWidth, ActualHeight)
            dc.DrawRectangle(If(Background, Brushes.White), New Pen(Brushes.LightGray, 1), r)
            Dim m As Double = 24
            If r.Width <= 2 * m OrElse r.Height <= 2 * m Then Return
            dc.DrawLine(New Pen(View.AxisX.Foreground, 1), New Point(m, r.Height - m), New Point(r.Width - m, r.Height - m))
            dc.DrawLine(New Pen(View.AxisY.Foreground, 1), New Point(m, m), New Point(m, r.Height - m))
        End Sub
    End Class

End Namespace
