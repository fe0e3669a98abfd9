' Connects this WPF page to its XAML markup. InitializeComponent loads the markup from the WelviTo
' assembly resource. While LoadComponent parses it, WPF calls Connect with a connection id and the
' created object for each named or event-bearing element. Connect either stores that object in a
' field of the page or attaches an event handler, so the fields can be used only after
' InitializeComponent has returned. Elements inside grid cell templates are connected later,
' through the IStyleConnector Connect, each time a template is built, using ids 130 and 131 from
' the same numbering.
Partial Public Class BasicSys
    Inherits Global.System.Windows.Controls.Page
    Implements Global.System.Windows.Markup.IComponentConnector
    Implements Global.System.Windows.Markup.IStyleConnector

    ''' <summary>
    ''' Set to True at the start of InitializeComponent, before LoadComponent runs, so a second call
    ''' returns without parsing the markup again. Because it is set first, a load that throws still
    ''' leaves it True, and a retry does nothing. Connect's Case Else also sets it.
    ''' </summary>
    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/WelviTo;component/basicsys.xaml", Global.System.UriKind.Relative)

        #ExternalSource("..\..\BasicSys.xaml",1)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)

        #End ExternalSource
    End Sub

    ''' <summary>
    ''' Called by LoadComponent once for each connected element of BasicSys.xaml, with its
    ''' connection id: the element's place in document order among the named elements and those
    ''' with event attributes. Moving, adding or removing such an element there shifts the ids.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        ' Each id has exactly one case, and each CType throws InvalidCastException if the object
        ' that arrives is not of the named type, so the ids here must match the order of elements
        ' in the markup. For example, inserting one named element just before the save button
        ' makes B_Save arrive as id 42, which Case 42 casts to C1TileViewItem, and loading fails.
        Select Case connectionId
            ' Id 1 is the first connected element in document order, the root grid, stored so page
            ' code can reach the layout root.
            Case 1 : Me.LayoutRoot = CType(target, Global.System.Windows.Controls.Grid)
            ' One range case covers ten images, ids 2 through 11. All get the same
            ' Image_MouseClick handler and none is kept in a field, so the handler receives the
            ' clicked image only as its sender. Adding an eleventh image to this run shifts every
            ' later id by one.
            Case 2 To 11 : AddHandler CType(target, Global.System.Windows.Controls.Image).MouseLeftButtonDown, AddressOf Image_MouseClick
            ' The field is assigned before AddHandler in the same case because the handler is
            ' attached through Me.CTV. Swapping the two statements would attach to Nothing and
            ' throw NullReferenceException. MaximizedIndexChanged is the only tile view event
            ' wired here.
            Case 12 : Me.CTV = CType(target, Global.C1.WPF.TileView.C1TileView) : AddHandler Me.CTV.MaximizedIndexChanged, AddressOf C1TileView_MaximizedIndexChanged
            ' SysTVI is the first of ten C1TileViewItem fields (ids 13, 42, 58, 94, 113, 134, 140,
            ' 155, 166 and 172), and each is only stored, with no handler attached by this method.
            Case 13 : Me.SysTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 14 : Me.T_Title = CType(target, Global.System.Windows.Controls.TextBox)
            Case 15 : Me.TPBT = CType(target, Global.System.Windows.Controls.StackPanel)
            Case 16 : Me.TB_Title = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 17 : Me.T_TitleImg = CType(target, Global.System.Windows.Controls.TextBox)
            Case 18 : Me.B_TC = CType(target, Global.System.Windows.Controls.Button)
            Case 19 : Me.B_TI = CType(target, Global.System.Windows.Controls.Button)
            Case 20 : Me.T_TopImg = CType(target, Global.System.Windows.Controls.TextBox)
            Case 21 : Me.B_LC = CType(target, Global.System.Windows.Controls.Button)
            Case 22 : Me.B_LI = CType(target, Global.System.Windows.Controls.Button)
            Case 23 : Me.T_Company = CType(target, Global.System.Windows.Controls.TextBox)
            Case 24 : Me.T_Support = CType(target, Global.System.Windows.Controls.TextBox)
            Case 25 : Me.T_Remark = CType(target, Global.System.Windows.Controls.TextBox)
            ' T_HelpName through T_VerName are cast to C1MaskedTextBox, so the markup must use
            ' that control at ids 26 to 29; a plain TextBox there would fail the cast at load.
            Case 26 : Me.T_HelpName = CType(target, Global.C1.WPF.C1MaskedTextBox)
            Case 27 : Me.T_HelpUrl = CType(target, Global.C1.WPF.C1MaskedTextBox)
            Case 28 : Me.T_ReportName = CType(target, Global.C1.WPF.C1MaskedTextBox)
            ' DataDept is the first of eleven C1DataGrid fields, which run up to DataBackup at
            ' 183. Every grid is only stored, with no event wiring from this method.
            Case 29 : Me.T_VerName = CType(target, Global.C1.WPF.C1MaskedTextBox)
            ' T_PassLen is a C1NumericBox, as are T_CustomInt1, T_CustomInt2, T_MaxNum, T_IDLen
            ' and T_IDMax.
            Case 30 : Me.T_PassLen = CType(target, Global.C1.WPF.C1NumericBox)
            Case 31 : Me.IsTask = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 32 : Me.IsReport = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 33 : Me.IsUserLock = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 34 : Me.IsAdminLock = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 35 : Me.IsZip = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 36 : Me.IsModule = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 37 : Me.IsAgentTask = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 38 : Me.IsJKD = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 39 : Me.IsKey = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 40 : Me.PBLoad = CType(target, Global.C1.WPF.C1ProgressBar)
            ' B_Save, like every other button kept in a field, gets no Click handler from this
            ' method. Only the unnamed buttons at ids 133, 151, 169, 178 and 179 get one here.
            Case 41 : Me.B_Save = CType(target, Global.System.Windows.Controls.Button)
            Case 42 : Me.DeptTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 43 : Me.B_Dept_Add = CType(target, Global.System.Windows.Controls.Button)
            ' T_Password is a PasswordBox, not a TextBox. In WPF its content is read through the
            ' Password property, and it has no Text property.
            Case 44 : Me.B_Dept_Edit = CType(target, Global.System.Windows.Controls.Button)
            Case 45 : Me.B_Dept_Del = CType(target, Global.System.Windows.Controls.Button)
            Case 46 : Me.B_Dept_Refresh = CType(target, Global.System.Windows.Controls.Button)
            Case 47 : Me.B_Dept_Input = CType(target, Global.System.Windows.Controls.Button)
            Case 48 : Me.T_DeptParent = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 49 : Me.T_DeptNumber = CType(target, Global.System.Windows.Controls.TextBox)
            Case 50 : Me.T_DeptName = CType(target, Global.System.Windows.Controls.TextBox)
            Case 51 : Me.T_DeptRemark = CType(target, Global.System.Windows.Controls.TextBox)
            Case 52 : Me.T_DeptCustom1 = CType(target, Global.System.Windows.Controls.TextBox)
            Case 53 : Me.T_DeptCustom2 = CType(target, Global.System.Windows.Controls.TextBox)
            Case 54 : Me.T_DeptCustom3 = CType(target, Global.System.Windows.Controls.TextBox)
            ' The five custom text fields are cast to the C1TextBoxBase base class, so any control
            ' derived from it can sit at ids 82 to 86 without failing the cast.
            Case 55 : Me.TreeDept = CType(target, Global.C1.WPF.C1TreeView)
            Case 56 : Me.DataDept = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            ' ViewDeptID, ViewUserID (92) and ViewGroupID (112) are menu items stored without a
            ' Click handler from this method.
            Case 57 : Me.ViewDeptID = CType(target, Global.System.Windows.Controls.MenuItem)
            Case 58 : Me.UserTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 59 : Me.B_User_Add = CType(target, Global.System.Windows.Controls.Button)
            Case 60 : Me.B_User_Edit = CType(target, Global.System.Windows.Controls.Button)
            Case 61 : Me.B_User_Del = CType(target, Global.System.Windows.Controls.Button)
            ' The two date fields are C1DateTimePicker controls from the DateTimeEditors
            ' namespace, not from the C1.WPF namespace that holds the other editors.
            Case 62 : Me.B_User_Clear = CType(target, Global.System.Windows.Controls.Button)
            Case 63 : Me.B_User_Refresh = CType(target, Global.System.Windows.Controls.Button)
            Case 64 : Me.T_Find = CType(target, Global.C1.WPF.C1MaskedTextBox)
            Case 65 : Me.B_User_Input = CType(target, Global.System.Windows.Controls.Button)
            Case 66 : Me.B_User_Data = CType(target, Global.System.Windows.Controls.Button)
            Case 67 : Me.B_User_Purview = CType(target, Global.System.Windows.Controls.Button)
            Case 68 : Me.IsRL = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 69 : Me.T_UserName = CType(target, Global.System.Windows.Controls.TextBox)
            Case 70 : Me.T_LoginName = CType(target, Global.System.Windows.Controls.TextBox)
            Case 71 : Me.T_Password = CType(target, Global.System.Windows.Controls.PasswordBox)
            Case 72 : Me.T_Mobile = CType(target, Global.System.Windows.Controls.TextBox)
            Case 73 : Me.T_EMail = CType(target, Global.System.Windows.Controls.TextBox)
            ' T_GroupParent and T_IDDate (122) are the only C1ComboBox fields.
            Case 74 : Me.IsEnable = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 75 : Me.IsLock = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 76 : Me.IsAPP = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 77 : Me.IsSync = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 78 : Me.UserProperty = CType(target, Global.C1.WPF.C1TabControl)
            Case 79 : Me.TreeUser = CType(target, Global.C1.WPF.C1TreeView)
            Case 80 : Me.UsersGroup = CType(target, Global.C1.WPF.C1TabItem)
            Case 81 : Me.ListUsers = CType(target, Global.C1.WPF.C1ListBox)
            Case 82 : Me.T_CustomText1 = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 83 : Me.T_CustomText2 = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 84 : Me.T_CustomText3 = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 85 : Me.T_CustomText4 = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 86 : Me.T_CustomText5 = CType(target, Global.C1.WPF.C1TextBoxBase)
            Case 87 : Me.T_CustomInt1 = CType(target, Global.C1.WPF.C1NumericBox)
            Case 88 : Me.T_CustomInt2 = CType(target, Global.C1.WPF.C1NumericBox)
            Case 89 : Me.T_CustomDate1 = CType(target, Global.C1.WPF.DateTimeEditors.C1DateTimePicker)
            Case 90 : Me.T_CustomDate2 = CType(target, Global.C1.WPF.DateTimeEditors.C1DateTimePicker)
            Case 91 : Me.DataUser = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 92 : Me.ViewUserID = CType(target, Global.System.Windows.Controls.MenuItem)
            Case 93 : Me.aa = CType(target, Global.C1.WPF.DataGrid.Filters.C1FullTextSearchBehavior)
            Case 94 : Me.GroupTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 95 : Me.B_Group_Add = CType(target, Global.System.Windows.Controls.Button)
            Case 96 : Me.B_Group_Edit = CType(target, Global.System.Windows.Controls.Button)
            Case 97 : Me.B_Group_Del = CType(target, Global.System.Windows.Controls.Button)
            Case 98 : Me.B_Group_Refresh = CType(target, Global.System.Windows.Controls.Button)
            Case 99 : Me.T_GroupNumber = CType(target, Global.System.Windows.Controls.TextBox)
            Case 100 : Me.T_GroupName = CType(target, Global.System.Windows.Controls.TextBox)
            Case 101 : Me.T_GroupParent = CType(target, Global.C1.WPF.C1ComboBox)
            ' Numbering jumps from 129 to 132 because ids 130 and 131 belong to images inside a
            ' cell template. Those two are connected by the IStyleConnector method, not here, and
            ' this gap must stay in step with that method.
            Case 102 : Me.GroupIco = CType(target, Global.System.Windows.Controls.Image)
            Case 103 : Me.B_GC = CType(target, Global.System.Windows.Controls.Button)
            Case 104 : Me.B_GP = CType(target, Global.System.Windows.Controls.Button)
            Case 105 : Me.B_GA = CType(target, Global.System.Windows.Controls.Button)
            ' This button's only connection is its Click handler BB_DelN_Click. No field holds it,
            ' so code can reach it only through the sender in that handler.
            Case 106 : Me.T_GroupRemark = CType(target, Global.System.Windows.Controls.TextBox)
            Case 107 : Me.IsExpanded = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 108 : Me.IsGModule = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 109 : Me.T_MaxNum = CType(target, Global.C1.WPF.C1NumericBox)
            Case 110 : Me.TreeGroup = CType(target, Global.C1.WPF.C1TreeView)
            Case 111 : Me.DataGroup = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 112 : Me.ViewGroupID = CType(target, Global.System.Windows.Controls.MenuItem)
            Case 113 : Me.AutoIDTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 114 : Me.TcN_Main = CType(target, Global.System.Windows.Controls.TabItem)
            Case 115 : Me.B_ID_Add = CType(target, Global.System.Windows.Controls.Button)
            Case 116 : Me.B_ID_Edit = CType(target, Global.System.Windows.Controls.Button)
            Case 117 : Me.B_ID_Del = CType(target, Global.System.Windows.Controls.Button)
            Case 118 : Me.B_ID_Refresh = CType(target, Global.System.Windows.Controls.Button)
            Case 119 : Me.ExampleID = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 120 : Me.T_IDName = CType(target, Global.System.Windows.Controls.TextBox)
            Case 121 : Me.T_IDSet = CType(target, Global.System.Windows.Controls.TextBox)
            Case 122 : Me.T_IDDate = CType(target, Global.C1.WPF.C1ComboBox)
            Case 123 : Me.T_IDLen = CType(target, Global.C1.WPF.C1NumericBox)
            ' B_CLog_Click is attached to an unnamed button, the only connection between 141 and
            ' 153 that wires an event instead of storing a field.
            Case 124 : Me.T_IDMax = CType(target, Global.C1.WPF.C1NumericBox)
            Case 125 : Me.C_IDIsAgain = CType(target, Global.System.Windows.Controls.CheckBox)
            Case 126 : Me.DataAutoID = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 127 : Me.B_ID_AllLock = CType(target, Global.System.Windows.Controls.Button)
            Case 128 : Me.B_ID_AllDel = CType(target, Global.System.Windows.Controls.Button)
            Case 129 : Me.DataAgain = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 132 : Me.TB_ID = CType(target, Global.System.Windows.Controls.TextBox)
            Case 133 : AddHandler CType(target, Global.System.Windows.Controls.Button).Click, AddressOf BB_DelN_Click
            Case 134 : Me.DataTypeTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 135 : Me.B_Type_Edit = CType(target, Global.System.Windows.Controls.Button)
            Case 136 : Me.B_Type_Refresh = CType(target, Global.System.Windows.Controls.Button)
            Case 137 : Me.T_DataTypeName = CType(target, Global.System.Windows.Controls.TextBox)
            Case 138 : Me.T_KeyWord = CType(target, Global.System.Windows.Controls.TextBox)
            Case 139 : Me.DataDataType = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 140 : Me.LogTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 141 : Me.B_Log_Clear = CType(target, Global.System.Windows.Controls.Button)
            Case 142 : Me.B_Log_Out = CType(target, Global.System.Windows.Controls.Button)
            Case 143 : Me.B_Log_Refresh = CType(target, Global.System.Windows.Controls.Button)
            ' Same pattern as id 133: BB_UnOnline_Click is the only link to this button.
            Case 144 : Me.R_G = CType(target, Global.System.Windows.Controls.Grid)
            Case 145 : Me.R_L = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 146 : Me.R_X = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 147 : Me.R_D = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 148 : Me.R_M = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 149 : Me.R_Y = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 150 : Me.R_A = CType(target, Global.System.Windows.Controls.RadioButton)
            Case 151 : AddHandler CType(target, Global.System.Windows.Controls.Button).Click, AddressOf B_CLog_Click
            Case 152 : Me.T_Count = CType(target, Global.System.Windows.Controls.TextBlock)
            ' Ids 178 and 179 are two unnamed buttons with different handlers, BB_BackupD_Click
            ' and B_ClearTable_Click. Swapping them in the markup swaps which handler each runs,
            ' and no cast error shows it because both are Buttons.
            Case 153 : Me.DataLog = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 154 : Me.MsgLog = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 155 : Me.UsersTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 156 : Me.B_Users_Add = CType(target, Global.System.Windows.Controls.Button)
            Case 157 : Me.B_Users_Edit = CType(target, Global.System.Windows.Controls.Button)
            Case 158 : Me.B_Users_Del = CType(target, Global.System.Windows.Controls.Button)
            Case 159 : Me.B_Users_Refresh = CType(target, Global.System.Windows.Controls.Button)
            Case 160 : Me.T_UsersSeq = CType(target, Global.System.Windows.Controls.TextBox)
            Case 161 : Me.T_UsersName = CType(target, Global.System.Windows.Controls.TextBox)
            Case 162 : Me.T_UsersRemark = CType(target, Global.System.Windows.Controls.TextBox)
            Case 163 : Me.DataUsers = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 164 : Me.B_Users_User = CType(target, Global.System.Windows.Controls.Button)
            Case 165 : Me.B_Users_Purview = CType(target, Global.System.Windows.Controls.Button)
            Case 166 : Me.OnlineTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 167 : Me.B_Online_Refresh = CType(target, Global.System.Windows.Controls.Button)
            Case 168 : Me.B_Online_Stop = CType(target, Global.System.Windows.Controls.Button)
            Case 169 : AddHandler CType(target, Global.System.Windows.Controls.Button).Click, AddressOf BB_UnOnline_Click
            Case 170 : Me.T_OnlineCount = CType(target, Global.System.Windows.Controls.TextBlock)
            Case 171 : Me.DataOnline = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            Case 172 : Me.BackupTVI = CType(target, Global.C1.WPF.TileView.C1TileViewItem)
            Case 173 : Me.B_Backup_Exc = CType(target, Global.System.Windows.Controls.Button)
            Case 174 : Me.B_Backup_Res = CType(target, Global.System.Windows.Controls.Button)
            Case 175 : Me.B_Backup_Del = CType(target, Global.System.Windows.Controls.Button)
            Case 176 : Me.B_Backup_Refresh = CType(target, Global.System.Windows.Controls.Button)
            Case 177 : Me.B_Backup_Clear = CType(target, Global.System.Windows.Controls.Button)
            Case 178 : AddHandler CType(target, Global.System.Windows.Controls.Button).Click, AddressOf BB_BackupD_Click
            Case 179 : AddHandler CType(target, Global.System.Windows.Controls.Button).Click, AddressOf B_ClearTable_Click
            Case 180 : Me.T_Database = CType(target, Global.System.Windows.Controls.TextBox)
            Case 181 : Me.T_Backup = CType(target, Global.C1.WPF.C1MaskedTextBox)
            Case 182 : Me.T_Flies = CType(target, Global.System.Windows.Controls.TextBox)
            Case 183 : Me.DataBackup = CType(target, Global.C1.WPF.DataGrid.C1DataGrid)
            ' An id outside every case, such as 130, 131 or anything above 183, raises no error
            ' here. It only sets _contentLoaded, which InitializeComponent has normally already
            ' set to True.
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
        ' Called once per template instance, so with many rows the same handler is added to many
        ' images. No field is assigned because one field could not hold them all. Any id other
        ' than 130 and 131 is ignored, since there is no Case Else.
        Select Case connectionId
            ' Id 130 gets Image_MouseLeftButtonDown and id 131 gets the separate
            ' Image_MouseLeftButtonDown_1, so the two template images keep distinct click
            ' behaviour. The sender is the image in the cell that was clicked.
            Case 130 : AddHandler CType(target, Global.System.Windows.Controls.Image).MouseLeftButtonDown, AddressOf Image_MouseLeftButtonDown
            ' If the two images swap places in the template, their ids swap too, and each would
            ' run the other's handler. Both are Images, so nothing fails at load to reveal it.
            Case 131 : AddHandler CType(target, Global.System.Windows.Controls.Image).MouseLeftButtonDown, AddressOf Image_MouseLeftButtonDown_1
        End Select
    End Sub
End Class
