' Stand-in for SpreadsheetGear (SpreadsheetGear2017.Core): the enums the program uses, and Color, SortKey.
Namespace SpreadsheetGear
    Public Enum ValueType
        Empty = 0
        Number = 1
        Text = 2
        Logical = 3
        [Error] = 4
    End Enum
    Public Enum ValidationType
        AnyValue = 0
        WholeNumber = 1
        [Decimal] = 2
        List = 3
        [Date] = 4
        Time = 5
        TextLength = 6
        Custom = 7
    End Enum
    Public Enum ValidationOperator
        Between = 0
        NotBetween = 1
        EqualTo = 2
        Equal = 2
        NotEqualTo = 3
        GreaterThan = 4
        LessThan = 5
        GreaterThanOrEqualTo = 6
        LessThanOrEqualTo = 7
    End Enum
    Public Enum ValidationAlertStyle
        [Stop] = 0
        Warning = 1
        Information = 2
    End Enum
    Public Enum FormatConditionType
        CellValue = 1
        Expression = 2
    End Enum
    Public Enum FormatConditionOperator
        Between = 1
        NotBetween = 2
        Equal = 3
        NotEqual = 4
        Greater = 5
        Less = 6
        GreaterEqual = 7
        LessEqual = 8
    End Enum
    Public Enum Pattern
        None = 0
        Solid = 1
    End Enum
    Public Enum BordersIndex
        EdgeLeft = 0
        EdgeTop = 1
        EdgeRight = 2
        EdgeBottom = 3
        DiagonalDown = 4
        DiagonalUp = 5
        InsideVertical = 6
        InsideHorizontal = 7
    End Enum
    Public Enum LineStyle
        None = 0
        Continuous = 1
        Dash = 2
        Dot = 3
        DashDot = 4
        DashDotDot = 5
        [Double] = 6
    End Enum
    ''' <summary>Values as the file formats number them.</summary>
    Public Enum HAlign
        General = 0
        Left = 1
        Center = 2
        Right = 3
    End Enum
    Public Enum VAlign
        Top = 0
        Center = 1
        Bottom = 2
    End Enum
    Public Enum UnderlineStyle
        None = 0
        [Single] = 1
        [Double] = 2
    End Enum
    Public Enum BorderWeight
        Hairline = 0
        Thin = 1
        Medium = 2
        Thick = 3
    End Enum
    Public Enum FileFormat
        Excel8 = 0
        OpenXMLWorkbook = 1
        OpenXMLWorkbookMacroEnabled = 2
    End Enum
    Public Enum PasteType
        All = 0
        Formats = 1
        Formulas = 2
        Values = 3
        Comments = 4
        Validation = 5
        AllExceptBorders = 6
        ColumnWidths = 7
        FormulasAndNumberFormats = 8
        ValuesAndNumberFormats = 9
    End Enum
    Public Enum PasteOperation
        None = 0
        Add = 1
        Subtract = 2
        Multiply = 3
        Divide = 4
    End Enum
    Public Enum InsertShiftDirection
        Down = 0
        Right = 1
    End Enum
    Public Enum PaperSize
        PaperA3 = 8
        PaperA4 = 9
        PaperB4 = 12
        PaperB5 = 13
    End Enum
    Public Enum PageOrientation
        Portrait = 0
        Landscape = 1
    End Enum
    Public Enum Calculation
        Automatic = 0
        Manual = 1
    End Enum
    Public Enum SearchOrder
        ByRows = 0
        ByColumns = 1
    End Enum
    Public Enum SearchDirection
        [Next] = 0
        Previous = 1
    End Enum
    Public Enum FindLookIn
        Formulas = 0
        Values = 1
    End Enum
    ''' <summary>VerifyKey passes 1 for a whole-cell match.</summary>
    Public Enum LookAt
        Part = 0
        Whole = 1
    End Enum
    Public Enum SortOrientation
        Rows = 0
        Columns = 1
    End Enum
    Public Enum SortOrder
        None = 0
        Ascending = 1
        Descending = 2
    End Enum
    Public Enum SortDataOption
        Normal = 0
        TextAsNumbers = 1
    End Enum
    Public Enum SheetVisibility
        Visible = 0
        Hidden = 1
        VeryHidden = 2
    End Enum
    ' Named by the program's alias imports only.
    Public Enum CellType
        Empty = 0
    End Enum
    <Flags> Public Enum CellFlags
        None = 0
    End Enum
    Public Enum TabAlignment
        Left = 0
    End Enum

    Public Class SortKey
        Public ReadOnly Property Key As Integer
        Public ReadOnly Property Order As SortOrder
        Public ReadOnly Property DataOption As SortDataOption
        Public Sub New(key As Integer, order As SortOrder, dataOption As SortDataOption)
            Me.Key = key : Me.Order = order : Me.DataOption = dataOption
        End Sub
    End Class

    Public Structure Color
        Public ReadOnly Property A As Byte
        Public ReadOnly Property R As Byte
        Public ReadOnly Property G As Byte
        Public ReadOnly Property B As Byte
        Private Sub New(a As Integer, r As Integer, g As Integer, b As Integer)
            _A = CByte(a) : _R = CByte(r) : _G = CByte(g) : _B = CByte(b)
        End Sub
        Public Shared Function FromArgb(alpha As Integer, red As Integer, green As Integer, blue As Integer) As Color
            Return New Color(alpha, red, green, blue)
        End Function
        Public Shared Function FromArgb(red As Integer, green As Integer, blue As Integer) As Color
            Return New Color(255, red, green, blue)
        End Function
        Public Function ToArgb() As Integer
            Return (CInt(A) << 24) Or (CInt(R) << 16) Or (CInt(G) << 8) Or B
        End Function
        Friend Shared Function FromArgb(argb As Integer) As Color
            Return New Color((argb >> 24) And 255, (argb >> 16) And 255, (argb >> 8) And 255, argb And 255)
        End Function
    End Structure
End Namespace

Namespace SpreadsheetGear.Printing
    Public Enum PrintWhat
        Sheet = 0
        Workbook = 1
        Selection = 2
    End Enum
End Namespace

Namespace SpreadsheetGear.Shapes
    Public Enum ShapeType
        AutoShape = 1
        Chart = 3
        Line = 9
        Picture = 13
        FormControl = 8
        TextBox = 17
    End Enum
    ''' <summary>The numbers the program's code compares with: 1 button (DesignFormula lists 1 and 6 as
    ''' buttons), 2 check box (its linked cell follows inserted rows in ReportView), 6 label (clickable
    ''' like a button in ReportView); no caller relies on the list box's number.</summary>
    Public Enum FormControlType
        None = -1
        Button = 1
        CheckBox = 2
        ListBox = 3
        Label = 6
    End Enum
    ''' <summary>Where IShape.ZOrder puts a shape among the shapes of its sheet.</summary>
    Public Enum ZOrderCmd
        BringToFront = 0
        SendToBack = 1
        BringForward = 2
        SendBackward = 3
    End Enum
    Public Enum Placement
        MoveAndSize = 1
        Move = 2
        FreeFloating = 3
    End Enum
    Public Enum AutoShapeType
        RectangleShape = 1
        RoundedRectangleShape = 5
        OvalShape = 9
        DiamondShape = 4
        TriangleShape = 7
        RightArrowShape = 33
        LeftArrowShape = 34
        UpArrowShape = 35
        DownArrowShape = 36
        DoubleArrowShape = 37
        StarShape16Point = 94
        StarShape32Point = 95
        FlowChartProcess = 61
        FlowChartCard = 75
        FlowChartPredefinedProcess = 65
        FlowChartPreparation = 64
        FlowChartDecision = 63
        FlowChartStartEnd = 69
        HeartShape = 21
        SmileyFaceShape = 17
        SunShape = 23
        MoonShape = 24
        LightningBoltShape = 22
        FlowChartOnPageConnector = 73
        Horizontal34DegreeScrollShape = 98
        PlusSignShape = 11
        LeftBracketShape = 29
        RightBracketShape = 30
        LeftBraceShape = 31
    End Enum
End Namespace
