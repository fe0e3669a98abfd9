' Binds the DesignFormula control's XAML markup to this class. InitializeComponent loads the
' markup once from the assembly's relative component URI. While Application.LoadComponent parses
' it, the loader calls Connect with each connection id and its element, and Connect either stores
' the element in the matching field or attaches an event handler. Elements inside the data grids'
' cell templates are connected separately, through the IStyleConnector Connect, each time a
' template is built into a cell. The _contentLoaded flag is the only state the methods share, and
' every element field stays Nothing until InitializeComponent has run.
Imports System.Data.SQLite
Imports Newtonsoft

Partial Public Class DesignFormula
    Inherits Global.System.Windows.Controls.UserControl
    Implements Global.System.Windows.Markup.IComponentConnector
    Implements Global.System.Windows.Markup.IStyleConnector

    ''' <summary>
    ''' InitializeComponent sets this to True before it calls LoadComponent. A second call therefore
    ''' returns at once, instead of loading the markup into this instance again and running Connect
    ''' again, which would replace the fields and attach the handlers for ids 78 and 89 a second
    ''' time. Connect also sets it for any id it does not know.
    ''' </summary>
    Private _contentLoaded As Boolean

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/WelviTo;component/design/designformula.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("..\..\Design\DesignFormula.xaml",1)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub

    ''' <summary>
    ''' Called by LoadComponent once for each connected element of DesignFormula.xaml, with its
    ''' connection id: the element's place in document order among the named elements and those
    ''' with event attributes. Moving, adding or removing such an element there shifts the ids.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        ' Each id selects exactly one element. CType throws InvalidCastException if the element in
        ' the markup no longer has the type the case expects, for example if T_Seq at id 24 became
        ' a different control type there while this case still casts to C1MaskedTextBox.
        Select Case connectionId
            ' Id 1 is the first connected element in document order. SP1 at id 2 is a
            ' ColumnDefinition, which shows that named non-visual elements take ids too and count
            ' toward the numbering.
            Case 1 : Me.LayoutRoot = CType(target, Global.System.Windows.Controls.Grid)
            Case 2 : Me.SP1 = CType(target, Global.System.Windows.Controls.ColumnDefinition)
            Case 3 : Me.TabControl1 = CType(target, Global.System.Windows.Controls.TabControl)
            Case 4 : Me.TabItem0 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 5 : Me.Grid3 = CType(target, Global.System.Windows.Controls.Grid)
            Case 6 : Me.IsDistinct = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 7 : Me.ExecAdd = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 8 : Me.ExecEdit = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 9 : Me.ExecView = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 10 : Me.ExecChange = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 11 : Me.ExecManage = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 12 : Me.ButtonList = CType(target, Global.C1.WPF.C1ComboBox)
            Case 13 : Me.ExecSave = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 14 : Me.ExecDel = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 15 : Me.ExecSub = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 16 : Me.ExecBack = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 17 : Me.ExecSave1 = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 18 : Me.ExecSave2 = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 19 : Me.TabControl0 = CType(target, Global.System.Windows.Controls.TabControl)
            Case 20 : Me.TabItem3 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 21 : Me.Rectangle1 = CType(target, Global.System.Windows.Shapes.Rectangle)
            Case 22 : Me.Label1 = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 23 : Me.T_Name = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 24 : Me.T_Seq = CType(target, Global.C1.WPF.C1MaskedTextBox)
            Case 25 : Me.IsEnable = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 26 : Me.FormulaType1 = CType(target, Global.System.Windows.Controls.RadioButton)
            ' FormulaType5 takes id 27, ahead of FormulaType2 at 28, because ids follow each
            ' element's position in the markup and not the number in its name. The same holds for
            ' B_11 at 153 before B_10 at 154.
            Case 27 : Me.FormulaType5 = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 28 : Me.FormulaType2 = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 29 : Me.IsShare = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 30 : Me.FormulaType3 = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 31 : Me.FormulaType4 = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 32 : Me.FormulaType6 = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 33 : Me.FormulaType8 = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 34 : Me.DeleteRow = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 35 : Me.IsClearAll = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 36 : Me.IsClearFill = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 37 : Me.T_Remark = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 38 : Me.IsFlow = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 39 : Me.T_Nodes = CType(target, Global.System.Windows.Controls.ListBox)
            Case 40 : Me.T_ColumnSort = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 41 : Me.IsProcedure = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 42 : Me.T_Top = CType(target, Global.C1.WPF.C1NumericBox)
            Case 43 : Me.IsGroup = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 44 : Me.IsUL = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 45 : Me.IsPC = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 46 : Me.IsTP = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 47 : Me.IsPreview = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 48 : Me.TabItem4 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 49 : Me.Grid2 = CType(target, Global.System.Windows.Controls.Grid)
            Case 50 : Me.ListNot = CType(target, Global.System.Windows.Controls.ListBox)
            Case 51 : Me.ListHas = CType(target, Global.System.Windows.Controls.ListBox)
            Case 52 : Me.B_Move1 = CType(target, Global.System.Windows.Controls.Button)
            Case 53 : Me.B_Move4 = CType(target, Global.System.Windows.Controls.Button)
            Case 54 : Me.B_Move2 = CType(target, Global.System.Windows.Controls.Button)
            Case 55 : Me.B_Move3 = CType(target, Global.System.Windows.Controls.Button)
            Case 56 : Me.TreeTemp = CType(target, Global.C1.WPF.C1TreeView)
            Case 57 : Me.TabItem1 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 58 : Me.TabControl2 = CType(target, Global.System.Windows.Controls.TabControl)
            Case 59 : Me.FI1 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 60 : Me.FillTable = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 61 : Me.T_FillTable = CType(target, Global.C1.WPF.C1ComboBox)
            ' Ids 63 to 65 are skipped between this grid and TQ_FormulaWhere at 66. They belong to
            ' elements in TQ_FieldList's cell templates, and those ids are handled by
            ' System_Windows_Markup_IStyleConnector_Connect below.
            Case 62 : Me.TQ_FieldList = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 66 : Me.TQ_FormulaWhere = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 67 : Me.TQ_WZ = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 68 : Me.IsLock = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 69 : Me.TQ_Max = CType(target, Global.System.Windows.Controls.Button)
            Case 70 : Me.FI2 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 71 : Me.Grid4 = CType(target, Global.System.Windows.Controls.Grid)
            ' Ids 73 and 74 are skipped here for the same reason. They are the event-bearing
            ' elements in ListGrid's cell templates and are connected per cell by the style
            ' connector.
            Case 72 : Me.ListGrid = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 75 : Me.LB_FormulaWhere = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 76 : Me.LB_WZ = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 77 : Me.C_ListType = CType(target, Global.C1.WPF.C1DropDown)
            ' The TextBlock at id 78 has an event attribute but no name, so no field is assigned.
            ' Only its MouseLeftButtonUp handler is attached, once, while the markup loads.
            Case 78 : AddHandler CType(target, Global.System.Windows.Controls.TextBlock).MouseLeftButtonUp, AddressOf TextBlock_MouseLeftButtonUp
            Case 79 : Me.C_ONE = CType(target, Global.C1.WPF.C1ComboBox)
            Case 80 : Me.C_TWO = CType(target, Global.C1.WPF.C1ComboBox)
            Case 81 : Me.B_Clear = CType(target, Global.System.Windows.Controls.Button)
            Case 82 : Me.B_Set = CType(target, Global.System.Windows.Controls.Button)
            Case 83 : Me.B_Cancel = CType(target, Global.System.Windows.Controls.Button)
            Case 84 : Me.C_ONE_O = CType(target, Global.C1.WPF.C1ComboBox)
            Case 85 : Me.C_TWO_O = CType(target, Global.C1.WPF.C1ComboBox)
            Case 86 : Me.C_ONE_D = CType(target, Global.C1.WPF.C1ComboBox)
            Case 87 : Me.C_TWO_D = CType(target, Global.C1.WPF.C1ComboBox)
            Case 88 : Me.T_STATE = CType(target, Global.System.Windows.Controls.TextBlock)
            ' Id 89 first stores the drop-down in C_ListSet and then subscribes
            ' C_ListSet_MouseLeftButtonUp through that field. The assignment must come before the
            ' AddHandler on the same line, or the handler would be added to Nothing.
            Case 89 : Me.C_ListSet = CType(target, Global.C1.WPF.C1DropDown) : AddHandler Me.C_ListSet.MouseLeftButtonUp, AddressOf C_ListSet_MouseLeftButtonUp
            Case 90 : Me.T_ListW = CType(target, Global.C1.WPF.C1NumericBox)
            Case 91 : Me.T_ListH = CType(target, Global.C1.WPF.C1NumericBox)
            Case 92 : Me.IsListSet = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 93 : Me.IsListMax = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 94 : Me.IsListOK = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 95 : Me.IsListCancel = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 96 : Me.IsListAll = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 97 : Me.IsListIME = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 98 : Me.IsListAdd = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 99 : Me.IsListBS = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 100 : Me.IsListLoad = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 101 : Me.FillListTable = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 102 : Me.T_FillListTable = CType(target, Global.C1.WPF.C1ComboBox)
            Case 103 : Me.MergeSingle = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 104 : Me.ISSingle = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 105 : Me.LB_Max = CType(target, Global.System.Windows.Controls.Button)
            Case 106 : Me.FI3 = CType(target, Global.System.Windows.Controls.TabItem)
            ' Ids 108 and 109 are skipped after HX_FieldList. They belong to its cell templates
            ' and are handled by the style connector, so A7 continues the numbering at 110.
            Case 107 : Me.HX_FieldList = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            ' A7 and A8 are DataGridTextColumn objects rather than visual elements. Because they
            ' are named in the markup, they receive ids like any control, so the rest of the class
            ' can reach the column definitions through these fields.
            Case 110 : Me.A7 = CType(target, Global.C1.WPF.DataGrid.DataGridTextColumn)
            Case 111 : Me.A8 = CType(target, Global.C1.WPF.DataGrid.DataGridTextColumn)
            Case 112 : Me.HX_FormulaWhere = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 113 : Me.HX_WZ = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 114 : Me.HX_Max = CType(target, Global.System.Windows.Controls.Button)
            Case 115 : Me.FI4 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 116 : Me.CD_FieldList = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            ' No ids are skipped around CD_FieldList: the grid is 116 and A9 to A11 follow
            ' straight on at 117 to 119. So, unlike the three grids above, no template elements of
            ' this grid pass through the style connector.
            Case 117 : Me.A9 = CType(target, Global.C1.WPF.DataGrid.DataGridTextColumn)
            Case 118 : Me.A10 = CType(target, Global.C1.WPF.DataGrid.DataGridTextColumn)
            Case 119 : Me.A11 = CType(target, Global.C1.WPF.DataGrid.DataGridTextColumn)
            Case 120 : Me.FI5 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 121 : Me.R_DR = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 122 : Me.R_DM = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 123 : Me.SC_FormulaWhere = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 124 : Me.Label2_Copy3 = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 125 : Me.FI0 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 126 : Me.FormulaContent = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 127 : Me.FormulaWhere = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 128 : Me.SQL_WZ = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 129 : Me.SQL_Max = CType(target, Global.System.Windows.Controls.Button)
            Case 130 : Me.FI6 = CType(target, Global.System.Windows.Controls.TabItem)
            Case 131 : Me.VC = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 132 : Me.Label2_Copy = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 133 : Me.VM = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 134 : Me.Label2_Copy1 = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 135 : Me.VN = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 136 : Me.C1Toolbar3 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarStrip)
            Case 137 : Me.B_0 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 138 : Me.B_SQL = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 139 : Me.B_Alias = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 140 : Me.B_AddList = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            ' The menu items at ids 170 to 174 are only stored in their fields. This method
            ' attaches no event to any of them.
            Case 141 : Me.B_DelList = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 142 : Me.B_Up = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 143 : Me.B_Down = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 144 : Me.B_1 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 145 : Me.B_2 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 146 : Me.B_3 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 147 : Me.B_4 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 148 : Me.B_5 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 149 : Me.B_6 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 150 : Me.B_7 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 151 : Me.B_8 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 152 : Me.B_9 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 153 : Me.B_11 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 154 : Me.B_10 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 155 : Me.B_14 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 156 : Me.B_12 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 157 : Me.B_13 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 158 : Me.B_15 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 159 : Me.B_16 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 160 : Me.B_17 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 161 : Me.B_18 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 162 : Me.B_19 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 163 : Me.B_20 = CType(target, Global.C1.WPF.Toolbar.C1ToolbarButton)
            Case 164 : Me.TileTools = CType(target, Global.C1.WPF.TileView.C1TileView)
            Case 165 : Me.TVI1 = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 166 : Me.TreeTable = CType(target, Global.C1.WPF.C1TreeView)
            Case 167 : Me.TreeLocal = CType(target, Global.C1.WPF.C1TreeView)
            Case 168 : Me.TreeOther = CType(target, Global.C1.WPF.C1TreeView)
            Case 169 : Me.FormulaList = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 170 : Me.StartAllItem = CType(target, Global.System.Windows.Controls.MenuItem)
            Case 171 : Me.StopAllItem = CType(target, Global.System.Windows.Controls.MenuItem)
            Case 172 : Me.CopyCurrentItem = CType(target, Global.System.Windows.Controls.MenuItem)
            Case 173 : Me.CopyShareItem = CType(target, Global.System.Windows.Controls.MenuItem)
            Case 174 : Me.ViewID = CType(target, Global.System.Windows.Controls.MenuItem)
            Case 175 : Me.T_Count = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 176 : Me.IsSQL = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 177 : Me.B_New = CType(target, Global.System.Windows.Controls.Button)
            Case 178 : Me.B_Edit = CType(target, Global.System.Windows.Controls.Button)
            Case 179 : Me.B_Del = CType(target, Global.System.Windows.Controls.Button)
            Case 180 : Me.B_GridUp = CType(target, Global.System.Windows.Controls.Button)
            Case 181 : Me.B_GridDown = CType(target, Global.System.Windows.Controls.Button)
            Case 182 : Me.B_Dictionary = CType(target, Global.System.Windows.Controls.Button)
            Case 183 : Me.B_Test = CType(target, Global.System.Windows.Controls.Button)
            Case 184 : Me.B_Save = CType(target, Global.System.Windows.Controls.Button)
            Case 185 : Me.B_Close = CType(target, Global.System.Windows.Controls.Button)
            ' An id with no case attaches nothing and leaves its element out of every field. It
            ' only sets _contentLoaded to True, which InitializeComponent has already done before
            ' loading, so the element stays unconnected and no error is raised.
            Case Else : Me._contentLoaded = True
        End Select
    End Sub

    ''' <summary>
    ''' Called for the elements with event attributes inside the grid cell templates, each time a
    ''' cell is built from its template.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IStyleConnector.Connect
        ' Here target is the element created for one cell, not a single shared element. The
        ' handlers are therefore attached once per built cell, and every time a grid creates cells
        ' from its templates again, this method runs again for the new elements.
        Select Case connectionId
            ' Id 63 is a button in TQ_FieldList's template. Every cell's button shares
            ' B_Content_Click, so the handler can tell cells apart only through its sender
            ' argument.
            Case 63 : AddHandler CType(target, Global.System.Windows.Controls.Button).Click, AddressOf B_Content_Click
            ' The drop-down at id 64 sits in TQ_FieldList's template, and its GotFocus fires per
            ' cell. TQ_FieldListDD_GotFocus therefore runs each time a cell's drop-down gains
            ' focus, not once for the grid.
            Case 64 : AddHandler CType(target, Global.C1.WPF.C1DropDown).GotFocus, AddressOf TQ_FieldListDD_GotFocus
            ' CheckBox_Click serves ids 65, 74 and 109, which sit in the templates of
            ' TQ_FieldList, ListGrid and HX_FieldList respectively. The one handler receives
            ' clicks from all three grids and can distinguish them only by its sender.
            Case 65 : AddHandler CType(target, Global.System.Windows.Controls.CheckBox).Click, AddressOf CheckBox_Click
            ' Id 73 is ListGrid's templated drop-down. It gets its own focus handler,
            ' ListGridDD_GotFocus, separate from the ones used by TQ_FieldList and HX_FieldList.
            Case 73 : AddHandler CType(target, Global.C1.WPF.C1DropDown).GotFocus, AddressOf ListGridDD_GotFocus
            Case 74 : AddHandler CType(target, Global.System.Windows.Controls.CheckBox).Click, AddressOf CheckBox_Click
            ' Id 108 is HX_FieldList's templated drop-down. It follows the same per-cell GotFocus
            ' pattern as ids 64 and 73, but with its own handler, HX_FieldListDD_GotFocus.
            Case 108 : AddHandler CType(target, Global.C1.WPF.C1DropDown).GotFocus, AddressOf HX_FieldListDD_GotFocus
            Case 109 : AddHandler CType(target, Global.System.Windows.Controls.CheckBox).Click, AddressOf CheckBox_Click
        End Select
    End Sub
End Class
