Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set before LoadComponent runs. A second call to InitializeComponent, including one made
    ''' while loading is still in progress, therefore does nothing, and elements are never connected
    ''' twice.
    ''' </summary>
    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/WelviTo;component/report/reportview.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    ''' <summary>
    ''' Called by LoadComponent once for each named element in the markup, with that element's
    ''' connection id and instance. The id-to-field mapping has to stay in step with the element
    ''' order in the XAML. If an element is added, removed or reordered there and these numbers are
    ''' not updated, a CType below throws InvalidCastException or the wrong field receives the
    ''' element.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Each branch sets one field and returns, so exactly one field is assigned per call. Ids 1
        ' through 49 are all handled here.
        If (connectionId = 1) Then
            ' Id 1 is the earliest named element in the markup. CType accepts the Grid or any
            ' subclass of it; a Nothing target leaves the field Nothing instead of throwing. Until
            ' LoadComponent has made these calls, every field assigned here is Nothing, so code
            ' that reads them before InitializeComponent finishes gets Nothing.
            Me.LayoutRoot = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 2) Then
            ' OldRoot and NewRoot (id 48) are both typed Grid. If the two elements traded places
            ' in the markup, both casts would still succeed and the two fields would silently hold
            ' each other's element.
            Me.OldRoot = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 3) Then
            ' A RowDefinition is not a visual element, yet it still gets a connection id. Removing
            ' its name from the markup shifts every later id by one.
            Me.TopRow = CType(target,System.Windows.Controls.RowDefinition)
            Return
        End If
        If (connectionId = 4) Then
            ' The target must be this barcode control or a subclass of it. The cast needs that
            ' library's assembly to resolve at run time.
            Me.KBGRCode = CType(target,C1.WPF.BarCode.C1BarCode)
            Return
        End If
        If (connectionId = 5) Then
            Me.BtTrigger = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 6) Then
            ' A SpreadsheetGear WorkbookView. It is typed by its own class, so a plain WPF control
            ' at this position fails the cast.
            Me.ExcelView = CType(target,SpreadsheetGear.Windows.Controls.WorkbookView)
            Return
        End If
        If (connectionId = 7) Then
            ' Ids 7 through 14 are consecutive menu-related elements. Adding a named item among
            ' them shifts the id of every later element, from ExcelSR onward to B_Close.
            Me.ExcelCopyItem = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 8) Then
            Me.ExcelPasteItem = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 9) Then
            Me.ExcelPasteValue = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 10) Then
            Me.ExcelMergeItem = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 11) Then
            Me.ExcelClearItem = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 12) Then
            ' The field is typed Separator, not MenuItem. Turning this markup element into a
            ' MenuItem, or the reverse, breaks this cast even when the id stays the same.
            Me.ExcelSR = CType(target,System.Windows.Controls.Separator)
            Return
        End If
        If (connectionId = 13) Then
            Me.ExcelUpItem = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 14) Then
            Me.ExcelDownItem = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 15) Then
            ' DeBugText and BtTrigger (id 5) are both TextBox fields. A reorder between them would
            ' not throw and would connect the wrong box.
            Me.DeBugText = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.StackPanel1 = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 17) Then
            ' Ids 17 through 33 are all Button fields. A shift inside this run reaches no failing
            ' cast while every target stays a Button; each field just receives a neighbour's
            ' button.
            Me.B_SaveSize = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 18) Then
            Me.B_DeBug = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 19) Then
            Me.B_Save = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 20) Then
            Me.B_SaveNew = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 21) Then
            Me.B_Submit = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 22) Then
            Me.B_Back = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 23) Then
            Me.B_Prog = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 24) Then
            Me.B_Print = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 25) Then
            Me.B_PrintPreview = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 26) Then
            Me.B_Outpt = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 27) Then
            Me.B_Camera = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 28) Then
            Me.B_Pic = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 29) Then
            Me.B_File = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 30) Then
            Me.B_InsertRow = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 31) Then
            Me.B_InsertRowS = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 32) Then
            Me.B_DeleteRow = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 33) Then
            Me.B_Find = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 34) Then
            ' Image is the first non-Button type after the button run. A one-step shift at the end
            ' of that run is caught here, or at B_Find, as an InvalidCastException.
            Me.BackImg = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 35) Then
            Me.LoadJD = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 36) Then
            ' A progress bar from the C1 WPF library, not the standard WPF ProgressBar. The two
            ' types are unrelated, so this cast fails if the markup uses the standard one.
            Me.LoadPB = CType(target,C1.WPF.C1ProgressBar)
            Return
        End If
        If (connectionId = 37) Then
            ' Rectangle comes from System.Windows.Shapes rather than System.Windows.Controls. It
            ' is still a named element and takes its own id.
            Me.CameraVideo = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 38) Then
            Me.DatePanel = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 39) Then
            ' The C1DateTimePicker is typed by its concrete class, so a different picker in the
            ' markup fails this cast.
            Me.DateTimePicker = CType(target,C1.WPF.DateTimeEditors.C1DateTimePicker)
            Return
        End If
        If (connectionId = 40) Then
            Me.DateEnter = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 41) Then
            Me.ComboPanel = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 42) Then
            ' The field is typed by the base class C1TextBoxBase, so any control derived from it
            ' in the markup passes the cast.
            Me.T_Input = CType(target,C1.WPF.C1TextBoxBase)
            Return
        End If
        If (connectionId = 43) Then
            ' A standard ListBox. A ComboBox placed at this position would fail the cast, because
            ' the two types are unrelated.
            Me.ComboSelect = CType(target,System.Windows.Controls.ListBox)
            Return
        End If
        If (connectionId = 44) Then
            ' A masked text box from the C1 library, distinct from the T_Input base type at id 42.
            Me.T_Find = CType(target,C1.WPF.C1MaskedTextBox)
            Return
        End If
        If (connectionId = 45) Then
            Me.ComboEnter = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 46) Then
            Me.ComboClose = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 47) Then
            ' IsTab is typed StackPanel, the same type as StackPanel1 at id 16.
            Me.IsTab = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 48) Then
            Me.NewRoot = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 49) Then
            ' 49 is the highest id handled. A new named element placed after it in the markup gets
            ' id 50, which no branch matches, so its field would stay Nothing.
            Me.B_Close = CType(target,System.Windows.Controls.Button)
            Return
        End If
        ' Reached only for an id outside 1 to 49. It marks the content as loaded, so any later
        ' InitializeComponent call returns without loading the markup again.
        Me._contentLoaded = true
    End Sub

End Class
