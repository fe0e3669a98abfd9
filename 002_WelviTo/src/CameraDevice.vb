' Stand-in for a camera device: WPF has no camera of its own and the program names no camera
' library, so this plain device shows an empty grey picture while it runs and takes that picture
' as a blank frame (PNG). No real picture is taken.

''' <summary>The camera B_Camera shows in CameraVideo and takes a frame from.</summary>
Public Class CameraDevice
    ''' <summary>What the camera shows while it runs.</summary>
    Public ReadOnly Property Preview As Brush = Brushes.DimGray
    Public ReadOnly Property IsRunning As Boolean

    Public Sub Start()
        _IsRunning = True
    End Sub

    Public Sub [Stop]()
        _IsRunning = False
    End Sub

    ''' <summary>The picture shown now, Width x Height pixels, as PNG bytes.</summary>
    Public Function Capture(ByVal Width As Integer, ByVal Height As Integer) As Byte()
        Dim V As New DrawingVisual
        Using C As DrawingContext = V.RenderOpen()
            C.DrawRectangle(Preview, Nothing, New Rect(0, 0, Width, Height))
        End Using
        Dim B As New RenderTargetBitmap(Math.Max(1, Width), Math.Max(1, Height), 96, 96, PixelFormats.Pbgra32)
        B.Render(V)
        Dim E As New PngBitmapEncoder
        E.Frames.Add(BitmapFrame.Create(B))
        Using M As New IO.MemoryStream
            E.Save(M)
            Return M.ToArray()
        End Using
    End Function
End Class
