' Stand-in for ComponentOne WPF (C1.WPF.BarCode.4): C1BarCode draws only a frame with its Text (no bar-code encoder).
Imports System.Globalization
Imports System.IO
Imports System.Windows.Media.Imaging

Namespace C1.WPF.BarCode

    Public Enum ImageFormat
        PNG
    End Enum

    ''' <summary>A bar-code placeholder: keeps Text and shows it in a frame; Save writes that picture.</summary>
    Public Class C1BarCode
        Inherits Control

        Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(C1BarCode),
            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender))

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        ''' <summary>Writes the control's picture to stream (at 200 x 80 while it has not been laid out).</summary>
        Public Sub Save(stream As Stream, format As ImageFormat)
            If ActualWidth <= 0 OrElse ActualHeight <= 0 Then
                Measure(New Size(200, 80))
                Arrange(New Rect(0, 0, 200, 80))
            End If
            Dim bmp As New RenderTargetBitmap(CInt(Math.Ceiling(ActualWidth)), CInt(Math.Ceiling(ActualHeight)), 96, 96, PixelFormats.Pbgra32)
            bmp.Render(Me)
            Dim encoder As New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(bmp))
            encoder.Save(stream)
        End Sub

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim r As New Rect(0, 0, ActualWidth, ActualHeight)
            dc.DrawRectangle(If(Background, Brushes.White), New Pen(Brushes.Black, 1), r)
            Dim ft As New FormattedText(If(Text, ""), CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(FontFamily, FontStyle, FontWeight, FontStretch),
                                        FontSize, If(Foreground, Brushes.Black), VisualTreeHelper.GetDpi(Me).PixelsPerDip)
            dc.DrawText(ft, New Point(Math.Max(0, (r.Width - ft.Width) / 2), Math.Max(0, (r.Height - ft.Height) / 2)))
        End Sub
    End Class

End Namespace
