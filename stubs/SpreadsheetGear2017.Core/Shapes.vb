' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Core): shapes, pictures, charts and form controls kept as data (position in points); nothing draws them.
Namespace SpreadsheetGear.Shapes
    Public Class IShapes
        Implements IEnumerable
        Private ReadOnly _ws As IWorksheet
        Private _next As Integer
        Friend Sub New(ws As IWorksheet)
            _ws = ws
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _ws.ShapeList.Count
            End Get
        End Property
        ''' <summary>Nothing when there is no such shape.</summary>
        Default Public ReadOnly Property Item(index As Integer) As IShape
            Get
                If index < 0 OrElse index >= _ws.ShapeList.Count Then Return Nothing
                Return _ws.ShapeList(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As IShape
            Get
                Return _ws.ShapeList.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Friend Function Add(type As ShapeType, prefix As String, left As Double, top As Double, width As Double, height As Double) As IShape
            _next += 1
            Dim s As New IShape(_ws) With {.Type = type, .Name = prefix & " " & _next, .Left = left, .Top = top, .Width = width, .Height = height}
            _ws.ShapeList.Add(s)
            _ws.Book.Touched()
            Return s
        End Function
        ''' <summary>A picture from image bytes (PNG, JPEG, ...).</summary>
        Public Function AddPicture(bytes As Byte(), left As Double, top As Double, width As Double, height As Double) As IShape
            Dim s = Add(ShapeType.Picture, "Picture", left, top, width, height)
            s.PictureData = bytes
            Return s
        End Function
        ''' <summary>A chart of the source cells, kept as its source address (nothing draws it).</summary>
        Public Function AddChart(source As IRange, left As Double, top As Double, width As Double, height As Double) As IShape
            Dim s = Add(ShapeType.Chart, "Chart", left, top, width, height)
            s.ChartSource = source.Worksheet.Name & "!" & source.Address
            Return s
        End Function
        Public Function AddShape(type As AutoShapeType, left As Double, top As Double, width As Double, height As Double) As IShape
            Dim s = Add(ShapeType.AutoShape, type.ToString(), left, top, width, height)
            s.AutoShapeType = type
            Return s
        End Function
        Public Function AddFormControl(type As FormControlType, left As Double, top As Double, width As Double, height As Double) As IShape
            Dim s = Add(ShapeType.FormControl, type.ToString(), left, top, width, height)
            s.FormControlType = type
            Return s
        End Function
        Public Function AddLine(beginX As Double, beginY As Double, endX As Double, endY As Double) As IShape
            Return Add(ShapeType.Line, "Line", Math.Min(beginX, endX), Math.Min(beginY, endY), Math.Abs(endX - beginX), Math.Abs(endY - beginY))
        End Function
        Public Function AddTextBox(left As Double, top As Double, width As Double, height As Double) As IShape
            Return Add(ShapeType.TextBox, "TextBox", left, top, width, height)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _ws.ShapeList.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class IShape
        Private ReadOnly _ws As IWorksheet
        Friend PictureData As Byte()
        ''' <summary>A chart's source cells, e.g. "Sheet1!$A$1:$C$4".</summary>
        Friend ChartSource As String
        Friend TextStyle As New StyleDesc
        Friend Sub New(ws As IWorksheet)
            _ws = ws
            Fill = New IFillFormat
            Line = New ILineFormat
            TextFrame = New ITextFrame(Me)
            ControlFormat = New IControlFormat
        End Sub
        Public Property Name As String
        Public Property Type As ShapeType
        Public Property AutoShapeType As AutoShapeType
        Public Property FormControlType As FormControlType = FormControlType.None
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property Placement As Placement = Placement.MoveAndSize
        Public Property PrintObject As Boolean = True
        Public Property Locked As Boolean = True
        Public Property Visible As Boolean = True
        Public ReadOnly Property Fill As IFillFormat
        Public ReadOnly Property Line As ILineFormat
        Public ReadOnly Property TextFrame As ITextFrame
        Public ReadOnly Property ControlFormat As IControlFormat
        ''' <summary>The cell under the shape's top-left corner.</summary>
        Public ReadOnly Property TopLeftCell As IRange
            Get
                Dim c = 0, x = 0.0
                Do While c < A1.MaxCol AndAlso x + _ws.ColPoints(c) <= Left
                    x += _ws.ColPoints(c) : c += 1
                Loop
                Dim r = 0, y = 0.0
                Do While r < A1.MaxRow AndAlso y + _ws.RowPoints(r) <= Top
                    y += _ws.RowPoints(r) : r += 1
                Loop
                Return New IRange(_ws, New Rect(r, c, r, c))
            End Get
        End Property
        Public Sub Delete()
            _ws.ShapeList.Remove(Me)
            _ws.Book.Touched()
        End Sub
        ''' <summary>Moves the shape to the front or back of its sheet's shapes, or one place forward or back (the list runs from back to front).</summary>
        Public Sub ZOrder(cmd As ZOrderCmd)
            Dim i = _ws.ShapeList.IndexOf(Me), j = i
            Select Case cmd
                Case ZOrderCmd.BringToFront : j = _ws.ShapeList.Count - 1
                Case ZOrderCmd.SendToBack : j = 0
                Case ZOrderCmd.BringForward : j = Math.Min(i + 1, _ws.ShapeList.Count - 1)
                Case ZOrderCmd.SendBackward : j = Math.Max(i - 1, 0)
            End Select
            _ws.ShapeList.RemoveAt(i)
            _ws.ShapeList.Insert(j, Me)
            _ws.Book.Touched()
        End Sub
    End Class

    ''' <summary>Several shapes, as selected in a view.</summary>
    Public Class IShapeRange
        Private ReadOnly _shapes As List(Of IShape)
        Public Sub New(shapes As IEnumerable(Of IShape))
            _shapes = shapes.ToList()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _shapes.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As IShape
            Get
                Return _shapes(index)
            End Get
        End Property
        Public Sub Delete()
            For Each s In _shapes
                s.Delete()
            Next
        End Sub
    End Class

    Public Class IFillFormat
        Public ReadOnly Property ForeColor As New IColorFormat
        Public Property Visible As Boolean = True
        Public Sub Solid()
            Visible = True
        End Sub
    End Class

    Public Class IColorFormat
        Public Property RGB As Color = Color.FromArgb(255, 255, 255)
    End Class

    Public Class ILineFormat
        Public Property Visible As Boolean = True
    End Class

    Public Class ITextFrame
        Friend Sub New(shape As IShape)
            Characters = New ICharacters(shape)
        End Sub
        Public ReadOnly Property Characters As ICharacters
        Public Property LockText As Boolean = True
    End Class

    Public Class ICharacters
        Friend Sub New(shape As IShape)
            Font = New IFont(Function() shape.TextStyle, Sub(change) change(shape.TextStyle))
        End Sub
        Public Property Text As String = ""
        Public ReadOnly Property Font As IFont
    End Class

    Public Class IControlFormat
        ''' <summary>Address of the cell the control is linked to, e.g. "$B$2".</summary>
        Public Property LinkedCell As String = ""
        Public Property Value As Double
    End Class
End Namespace
