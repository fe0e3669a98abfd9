' Builds a page that puts a tree of groups in GridGT and one data, OLAP or chart view in GridQY.
' On Loaded, InitializeTree either reuses the existing tree or replaces it with a new SCTreeView,
' wires its menu and selection handlers, and calls LoadDataView. It then runs one batched SQL read
' and stores each result set in Ds under a fixed table name. It uses those tables to build the
' root tree item and the quoted RID list in UPRID. LoadDataView, LoadOlapView and LoadChartView
' each clear GridQY before adding their view, so only one view is shown at a time. Much of the
' behaviour depends on shared values such as UUID, VerID, UserDesign, UserWidth and ModuleWidth.
Imports System.IO
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Report
    Inherits Page
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Group id set by the host page. When it is empty, the root is the SYS_GROUP row whose PID is
    ''' "-2" and the tree is built from "-1". Otherwise the root is the row whose GID equals it, and
    ''' it also selects the matching width entry in ModuleWidth.
    ''' </summary>
    Public MGID As String
    ''' <summary>
    ''' Receives the tables read by InitializeTree. A DataSet rejects two tables with the same name,
    ''' so every reload removes the old tables by name before adding the new ones.
    ''' </summary>
    Dim Ds As New DataSet
    Dim CF As New Collection
    Dim CV As New Collection
    Dim Tg As TransformGroup
    ''' <summary>
    ''' Replaced by each LoadChartView call, and linked to that call's CC1 and CC2 drop targets.
    ''' </summary>
    Dim _ddManager As C1DragDropManager
    Dim RID As String
    ''' <summary>
    ''' Comma-separated list of quoted RIDs, built by InitializeTree from the permission rows.
    ''' </summary>
    Dim UPRID As String
    Dim ViewPur As String
    Dim MainTable As String
    Dim LockMsg As String
    Dim LockSQL As String
    Dim EditPur As Integer
    Dim DelPur As Integer
    Dim FCC As Integer
    ''' <summary>
    ''' Checked state given to the IsDetails toggle of each new data view.
    ''' </summary>
    Dim IDS As Boolean = True
    Dim ILC As Boolean = True
    Dim JZSBBZ As Integer
    Dim JZSBJG As Integer
    Dim CWCount As Integer
    Dim F1 As String
    Dim F2 As New Collection
    Dim YZSQ As Boolean
    Dim OXS As String = ""

    Friend WithEvents LayoutRoot As Grid
    Friend WithEvents SP3 As ColumnDefinition
    Friend WithEvents GridGT As Grid
    Friend WithEvents SP2 As GridSplitter
    Friend WithEvents GridQY As Grid

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Set once the markup is loaded, so a second InitializeComponent call returns early.
    ''' </summary>
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/WelviTo;component/report.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    ''' <summary>
    ''' Called by LoadComponent once for each named element of Report.xaml, with its place in
    ''' document order as the connection id.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Ids 1 to 5 map to the order of the named elements in Report.xaml. Adding or reordering
        ' names there changes which field each id fills.
        Select Case connectionId
            Case 1 : Me.LayoutRoot = CType(target, System.Windows.Controls.Grid)
            Case 2 : Me.SP3 = CType(target, System.Windows.Controls.ColumnDefinition)
            Case 3 : Me.GridGT = CType(target, System.Windows.Controls.Grid)
            Case 4 : Me.SP2 = CType(target, System.Windows.Controls.GridSplitter)
            Case 5 : Me.GridQY = CType(target, System.Windows.Controls.Grid)
            Case Else : Me._contentLoaded = True
        End Select
    End Sub

    ''' <summary>
    ''' WPF raises Loaded each time the page joins a visual tree, not only the first time.
    ''' InitializeTree(True) therefore decides whether a rebuild is needed.
    ''' </summary>
    Private Sub Report_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        InitializeTree(True)
    End Sub

    Private Sub InitializeTree(Type As Boolean)
        ' Fast path: Type is True, a tree already exists, and Tag still equals the current UUID,
        ' so only the storyboard runs. A different user or a False argument forces a full rebuild.
        ' Plain And evaluates all three tests.
        If Type = True And GridGT.Children.Count > 0 And Tag = UUID Then
            StartStoryboard()
            Exit Sub
        End If
        ' Storing UUID in Tag is what lets the next Loaded for the same user take the fast path.
        Tag = UUID
        ILC = True
        Dim NSCTree As New SCTreeView
        ' VerID 1 hides the dictionary item and VerID 3 shows it. Any other value keeps the
        ' SCTreeView default.
        If VerID = 1 Then
            NSCTree.DictionaryItem.Visibility = Visibility.Collapsed
        ElseIf VerID = 3 Then
            NSCTree.DictionaryItem.Visibility = Visibility.Visible
        End If
        ' This block runs after the VerID choice. Without design rights it collapses every
        ' template-editing entry, S2 and the dictionary item, overriding that choice.
        If UserDesign = False Then
            NSCTree.InsertTempItem.Visibility = Visibility.Collapsed
            NSCTree.EditTempItem.Visibility = Visibility.Collapsed
            NSCTree.DeleteTempItem.Visibility = Visibility.Collapsed
            NSCTree.ClaerTempItem.Visibility = Visibility.Collapsed
            NSCTree.PropertyTempItem.Visibility = Visibility.Collapsed
            NSCTree.DictionaryItem.Visibility = Visibility.Collapsed
            NSCTree.S2.Visibility = Visibility.Collapsed
            NSCTree.CopyTempItem.Visibility = Visibility.Collapsed
            NSCTree.OutTempItem.Visibility = Visibility.Collapsed
            NSCTree.TempListItem.Visibility = Visibility.Collapsed
        End If
        Try
            ' Clearing first keeps the new SCTreeView at GridGT.Children(0). LoadDataView depends
            ' on this, because it casts that child directly.
            GridGT.Children.Clear()
            Dim TreeGroup = NSCTree.TreeGroup
            GridGT.Children.Add(NSCTree)
            NSCTree.IsLoading.IsIndeterminate = True
            ' Handlers are attached to the freshly created tree. A rebuild never adds a second
            ' copy to the same control, because the old tree is discarded by Clear.
            AddHandler TreeGroup.SelectionChanging, AddressOf TreeGroup_SelectionChanging
            AddHandler TreeGroup.SelectionChanged, AddressOf TreeGroup_SelectionChanged
            AddHandler NSCTree.RefreshTreeItem.Click, AddressOf RefreshTreeItem_Click
            AddHandler NSCTree.InsertTempItem.Click, AddressOf InsertTempItem_Click
            AddHandler NSCTree.EditTempItem.Click, AddressOf EditTempItem_Click
            AddHandler NSCTree.DeleteTempItem.Click, AddressOf DeleteTempItem_Click
            AddHandler NSCTree.PropertyTempItem.Click, AddressOf PropertyTempItem_Click
            AddHandler NSCTree.DictionaryItem.Click, AddressOf DictionaryItem_Click
            AddHandler NSCTree.CopyTempItem.Click, AddressOf CopyTempItem_Click
            AddHandler NSCTree.OutTempItem.Click, AddressOf OutTempItem_Click
            AddHandler NSCTree.ClaerTempItem.Click, AddressOf ClearTempItem_Click
            AddHandler NSCTree.TempListItem.Click, AddressOf TempListItem_Click
            AddHandler NSCTree.FindTemp.KeyDown, AddressOf FindTempItem_Key
            GC.Collect()
            ' LoadDataView runs before the SQL read below, and the new tree has no items yet. So
            ' its SelectedItem is Nothing. On the first load Ds also has no template tables, so
            ' the VerID 3 lookups there find nothing. On a rebuild they see the previous load's
            ' tables.
            LoadDataView()
            Dim Result As DbCommandExecuteResult
            ' VerID 1, 2 or 4 take a single UserWidth, and 0 keeps the markup width. Otherwise
            ' ModuleWidth is split into "id,width" pairs separated by "|", and the first pair
            ' whose id equals MGID wins. For example, "A,200|B,300" with MGID "B" gives 300
            ' pixels. A non-numeric width makes CInt throw into the Catch below.
            If VerID = 1 OrElse VerID = 2 OrElse VerID = 4 Then
                If UserWidth <> 0 Then
                    SP3.Width = New GridLength(UserWidth)
                End If
            ElseIf ModuleWidth <> "" Then
                Dim Temp() As String = Split(ModuleWidth, "|")
                For i = 1 To Temp.Length
                    Dim Temp1 As String() = Split(Temp(i - 1), ",")
                    If Temp1(0) = MGID And Temp1.Length = 2 Then
                        SP3.Width = New GridLength(CInt(Temp1(1)))
                        Exit For
                    End If
                Next
            End If
            ' Old tables must be removed before the Add calls further down, or the duplicate names
            ' make the DataSet throw.
            If Ds.Tables.IndexOf("SYS_GROUP") <> -1 Then Ds.Tables.Remove("SYS_GROUP")
            If Ds.Tables.IndexOf("SYS_PURVIEW") <> -1 Then Ds.Tables.Remove("SYS_PURVIEW")
            If Ds.Tables.IndexOf("SYS_REPORT_EXTEND") <> -1 Then Ds.Tables.Remove("SYS_REPORT_EXTEND")
            If Ds.Tables.IndexOf("SYS_VIEW_TEMPLATE") <> -1 Then
                Ds.Tables.Remove("SYS_VIEW_TEMPLATE") : GC.Collect()
            End If
            If Ds.Tables.IndexOf("SYS_REPORT_GROUP") <> -1 Then
                Ds.Tables.Remove("SYS_REPORT_GROUP") : GC.Collect()
            End If
            ClearCmdB()
            ' The statements are joined with ";" into one batch. Their order fixes the
            ' ReaderDataSet index used below: 0 groups, 1 purview, 2 report group, 3 templates,
            ' and 4 extend only when VerID is 3.
            SQL = "SELECT * FROM SYS_GROUP ORDER BY GROUPNUMBER;"
            If VerID = 1 Then
                ' A purview row is kept if any of add, view, edit or delete passes. With VerID 1
                ' the permission columns are compared with the text "无权限"; other versions compare
                ' them with 4.
                SQL &= ("SELECT * FROM SYS_PURVIEW WHERE (UUID='" & UUID & "' OR UUID IN (SELECT UGID FROM SYS_USERS_LINK WHERE UUID='" & UUID & "')) AND (REPORTADD='1' OR REPORTVIEW<>'无权限' OR REPORTEDIT<>'无权限' OR REPORTDEL<>'无权限');")
            Else
                SQL &= ("SELECT * FROM SYS_PURVIEW WHERE (UUID='" & UUID & "' OR UUID IN (SELECT UGID FROM SYS_USERS_LINK WHERE UUID='" & UUID & "')) AND (REPORTADD='1' OR REPORTVIEW<>4 OR REPORTEDIT<>4 OR REPORTDEL<>4);")
            End If
            SQL &= "SELECT * FROM SYS_REPORT_GROUP WHERE UUID='" & UUID & "';"
            ' VerID 1 or 4 reads only templates with TEMPLATETYPE 1. VerID 3 reads every template
            ' plus the enabled SYS_REPORT_EXTEND rows ordered by SEQ.
            If VerID = 1 Or VerID = 4 Then
                SQL &= "SELECT RID,GID,TEMPLATENAME,TEMPLATETYPE,ISENABLE,ISSUPER,WINDOWW,WINDOWH,ISMAXWINDOW,ICO,ADDNAME,ISFLOW,ISPOP,UUID,ISHIDEADDUSER,ISHIDEADDDATE,ISHIDEALTERUSER,ISHIDEALTERDATE,TITLECOLOR,TIPS,ISAPP,ISTEST FROM SYS_VIEW_TEMPLATE WHERE TEMPLATETYPE = 1 ORDER BY TEMPLATENUMBER ASC;"
            ElseIf VerID = 3 Then
                SQL &= "SELECT RID,GID,TEMPLATENAME,TEMPLATETYPE,ISENABLE,ISSUPER,WINDOWW,WINDOWH,ISMAXWINDOW,ICO,ADDNAME,ISFLOW,ISPOP,UUID,ISHIDEADDUSER,ISHIDEADDDATE,ISHIDEALTERUSER,ISHIDEALTERDATE,TITLECOLOR,TIPS,ISAPP,ISTEST FROM SYS_VIEW_TEMPLATE ORDER BY TEMPLATENUMBER ASC;"
                SQL &= "SELECT * FROM SYS_REPORT_EXTEND WHERE ISENABLE ='1' ORDER BY SEQ;"
            End If
            With CmdB
                .CommandText = SQL
                .CommandType = DbCommandType.Text
                .ExecuteType = DbExecuteType.Reader
                Result = CmdB.Execute()
            End With
            ' An empty ErrMsg means success. Any other text is shown in a message box, and no tree
            ' item is added.
            If Result.ErrMsg = "" Then
                Result.ReaderDataSet(0).TableName = "SYS_GROUP" : Ds.Tables.Add(Result.ReaderDataSet(0))
                Result.ReaderDataSet(1).TableName = "SYS_PURVIEW" : Ds.Tables.Add(Result.ReaderDataSet(1))
                Result.ReaderDataSet(2).TableName = "SYS_REPORT_GROUP" : Ds.Tables.Add(Result.ReaderDataSet(2))
                Result.ReaderDataSet(3).TableName = "SYS_VIEW_TEMPLATE" : Ds.Tables.Add(Result.ReaderDataSet(3))
                If VerID = 3 Then
                    Result.ReaderDataSet(4).TableName = "SYS_REPORT_EXTEND" : Ds.Tables.Add(Result.ReaderDataSet(4))
                End If
                Dim SP As New StackPanel
                Dim Image As New Image
                Dim TextBlock As New TextBlock
                Dim SB As SolidColorBrush = Application.Current.Resources("Foreground2")
                Dim Item As New C1TreeViewItem
                ' Default icon, used unless the root group row carries a usable ICO blob.
                Image.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
                Dim DR As IEnumerable(Of DataRow) = Nothing
                ' If no row matches, the item is still added, with the default icon and an empty
                ' caption.
                If MGID = "" Then
                    DR = From Row In Ds.Tables("SYS_GROUP").Rows Where Row("PID") = "-2"
                Else
                    DR = From Row In Ds.Tables("SYS_GROUP").Rows Where Row("GID") = MGID
                End If
                If DR.Count > 0 Then
                    Dim BM As New BitmapImage
                    If DR(0)("GROUPNAME") Is Nothing Then
                        TextBlock.Text = Application.Current.Resources("S_All")
                    Else
                        TextBlock.Text = DR(0)("GROUPNAME")
                    End If
                    If DR(0)("ICO") IsNot Nothing AndAlso Not IsDBNull(DR(0)("ICO")) Then
                        Dim temp() As Byte = DR(0)("ICO")
                        ' Icons of one byte or less are ignored. Longer arrays are decoded from
                        ' memory, because BitmapImage reads StreamSource between BeginInit and
                        ' EndInit.
                        If temp.Length > 1 Then
                            BM.BeginInit()
                            BM.StreamSource = New MemoryStream(temp)
                            BM.EndInit()
                            Image.Source = BM
                        End If
                        temp = Nothing
                        BM = Nothing
                    End If
                End If
                TextBlock.Foreground = SB
                TextBlock.VerticalAlignment = Windows.VerticalAlignment.Center
                TextBlock.Margin = New Thickness(2, 3, 0, 0)
                SP.Children.Add(Image)
                SP.Children.Add(TextBlock)
                SP.Orientation = Windows.Controls.Orientation.Horizontal
                Item.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Item.Header = SP
                ' The root tag is "-1" for the full tree, or MGID followed by "G" when a single
                ' group is the root.
                If MGID = "" Then
                    Item.Tag = "-1"
                Else
                    Item.Tag = MGID & "G"
                End If
                Item.IsExpanded = True
                TreeGroup.Items.Add(Item)
                UPRID = ""
                ' Collects the RID of each purview row whose REPORTADD is True or whose REPORTVIEW
                ' is not "无权限". For example, RIDs 5 and 7 give "'5','7'" once the trailing comma
                ' is cut. With no match the list becomes "'1'", so it is never empty.
                For I = 1 To Ds.Tables("SYS_PURVIEW").Rows.Count
                    If Ds.Tables("SYS_PURVIEW").Rows(I - 1)("REPORTADD") = True OrElse Ds.Tables("SYS_PURVIEW").Rows(I - 1)("REPORTVIEW") <> "无权限" Then
                        UPRID &= ("'" & Ds.Tables("SYS_PURVIEW").Rows(I - 1)("RID").ToString & "',")
                    End If
                Next
                If UPRID.Length > 0 Then
                    UPRID = Left(UPRID, UPRID.Length - 1)
                Else
                    UPRID = "'1'"
                End If
                Dim DataCount = Result.ReaderDataSet(2).Rows.Count
                ' With no MGID, the tree grows from "-1". With MGID, the subtree under that group
                ' is built, and BuildingTemp is then also called on the root item.
                If MGID = "" Then
                    BuildingGroup("-1", Item)
                Else
                    BuildingGroup(MGID, Item)
                    BuildingTemp(Item)
                End If
                If UserDesign = False Then
                    BuildingGroupView(Item)
                End If
                NSCTree.IsLoading.IsIndeterminate = False
            Else
                NSCTree.IsLoading.IsIndeterminate = False
                C1.WPF.C1MessageBox.Show(Result.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
            ' Clears ReaderResult and forces a collection after the result tables have been added
            ' to Ds.
            Result.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            ' Any exception during the build stops the loading bar and shows its message. The tree
            ' keeps whatever items were added before the failure.
            NSCTree.IsLoading.IsIndeterminate = False
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try

    End Sub
    ''' <summary>
    ''' 加载表格视图
    ''' </summary>
    Private Sub LoadDataView()
        ' Tags "DATA", "OLAP" and "CHART" tell apart the three views that can occupy GridQY. Each
        ' loader clears GridQY before adding its own view.
        GridQY.Children.Clear()
        Dim NSCDataView As New SCDataView
        ' DirectCast throws if GridGT is empty or its first child is not an SCTreeView. This is
        ' why InitializeTree adds the tree before calling this method.
        Dim SCTree As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        Dim SCID As String = GetTreeID(SCTree)
        NSCDataView.Margin = New Thickness(0, 0, 0, 0)
        NSCDataView.Tag = "DATA"
        If IsNothing(SCTree.SelectedItem) = False Then
            ' Set only when a tree item is selected. Otherwise B_Add keeps the caption from its
            ' markup.
            NSCDataView.B_Add.Content = (PartingTree(SCTree.SelectedItem, 3))
        End If
        If UserDesign = True Then
            NSCDataView.B_Design.Visibility = Windows.Visibility.Visible
        Else
            NSCDataView.B_Design.Visibility = Windows.Visibility.Collapsed
            NSCDataView.SaveSEQ.Visibility = Windows.Visibility.Collapsed
            NSCDataView.ViewID.Visibility = Windows.Visibility.Collapsed
        End If
        ' VerID 3 always shows search. It shows the task button when the selected template's
        ' ISFLOW is True. It calls ReportExtend when the first extend row for that RID has TYPE 0.
        ' The IndexOf checks skip each lookup while its table is absent.
        If VerID = 3 Then
            NSCDataView.B_Search.Visibility = Windows.Visibility.Visible
            If Ds.Tables.IndexOf("SYS_VIEW_TEMPLATE") > -1 Then
                Dim DR = From Row In Ds.Tables("SYS_VIEW_TEMPLATE").Rows Where Row("RID") = SCID
                If DR.Count > 0 Then
                    If DR(0)("ISFLOW") = True Then
                        NSCDataView.B_Task.Visibility = Windows.Visibility.Visible
                    End If
                End If
            End If
            If Ds.Tables.IndexOf("SYS_REPORT_EXTEND") > -1 Then
                Dim DR = From Row In Ds.Tables("SYS_REPORT_EXTEND").Rows Where Row("RID") = SCID
                If DR.Count > 0 Then
                    If DR(0)("TYPE") = 0 Then
                        ReportExtend(NSCDataView, SCID, DR)
                    End If
                End If
            End If
            If UserDesign = True Then
                NSCDataView.EditProgItem.Visibility = Windows.Visibility.Visible
            End If
        End If
        ' Applied to every data view: S3, S4 and IsDetails are hidden and IsDetails is disabled.
        ' Its checked state still follows IDS.
        NSCDataView.S3.Visibility = Windows.Visibility.Collapsed
        NSCDataView.S4.Visibility = Windows.Visibility.Collapsed
        NSCDataView.IsDetails.Visibility = Windows.Visibility.Collapsed
        NSCDataView.IsDetails.IsEnabled = False
        NSCDataView.IsDetails.IsChecked = IDS
        NSCDataView.SPTag.Tag = ""
        AddHandler NSCDataView.B_Add.Click, AddressOf B_Add_Click
        AddHandler NSCDataView.B_Edit.Click, AddressOf B_Edit_Click
        AddHandler NSCDataView.B_View.Click, AddressOf B_View_Click
        AddHandler NSCDataView.B_Refresh.Click, AddressOf B_Refresh_Click
        AddHandler NSCDataView.B_Del.Click, AddressOf B_Del_Click
        AddHandler NSCDataView.B_Design.Click, AddressOf B_Design_Click
        AddHandler NSCDataView.IsPage.Click, AddressOf IsPage_Click
        AddHandler NSCDataView.B_Search.Click, AddressOf B_Search_Click
        ' Lambdas drop sender and event arguments for handlers that take no parameters.
        AddHandler NSCDataView.B_Task.Click, Sub(Sender As Object, E As RoutedEventArgs) TaskHandle()
        AddHandler NSCDataView.EditItem.Click, AddressOf EditItem_Click
        AddHandler NSCDataView.TaskProgItem.Click, Sub(Sender As Object, E As RoutedEventArgs) TaskProg()
        AddHandler NSCDataView.ExcelOutItem.Click, Sub(Sender As Object, E As RoutedEventArgs) ExcelOut()
        AddHandler NSCDataView.ExcelInItem.Click, Sub(Sender As Object, E As RoutedEventArgs) ExcelIn()
        AddHandler NSCDataView.ViewItem.Click, AddressOf ViewItem_Click
        AddHandler NSCDataView.DelItem.Click, AddressOf DelItem_Click
        AddHandler NSCDataView.DataGroup.Click, AddressOf DataGroup_Click
        AddHandler NSCDataView.IsDetails.Click, AddressOf IsDetails_Click
        AddHandler NSCDataView.EditProgItem.Click, Sub(Sender As Object, E As RoutedEventArgs) EditProg()
        AddHandler NSCDataView.ManuaUnlLock.Click, Sub(Sender As Object, E As RoutedEventArgs) ManualUnLock()
        AddHandler NSCDataView.ManualLock.Click, Sub(Sender As Object, E As RoutedEventArgs) ManualLock()
        AddHandler NSCDataView.SaveSEQ.Click, Sub(Sender As Object, E As RoutedEventArgs) SaveSEQ()
        AddHandler NSCDataView.ViewID.Click, Sub(Sender As Object, E As RoutedEventArgs) ViewID()
        AddHandler NSCDataView.DataView.SelectionChanged, AddressOf DataView_SelectionChanged
        AddHandler NSCDataView.DataView.LoadedColumnHeaderPresenter, AddressOf DataView_LoadedColumnHeaderPresenter
        AddHandler NSCDataView.DataView.LoadedRowHeaderPresenter, AddressOf DataView_LoadedRowHeaderPresenter
        AddHandler NSCDataView.DataView.LoadedCellPresenter, AddressOf DataView_LoadedCellPresenter
        AddHandler NSCDataView.DataView.LoadedRowPresenter, AddressOf DataView_LoadedRowPresenter
        AddHandler NSCDataView.DataView.FilterOpened, AddressOf DataView_FilterOpened
        AddHandler NSCDataView.DataView.GroupChanged, AddressOf DataView_GroupChanged
        AddHandler NSCDataView.DataDetails.LoadedRowHeaderPresenter, AddressOf DataDetails_LoadedRowHeaderPresenter
        ' DataDetails shares the column header and cell handlers with DataView, but uses its own
        ' row header handler.
        AddHandler NSCDataView.DataDetails.LoadedColumnHeaderPresenter, AddressOf DataView_LoadedColumnHeaderPresenter
        AddHandler NSCDataView.DataDetails.LoadedCellPresenter, AddressOf DataView_LoadedCellPresenter
        GridQY.Children.Add(NSCDataView)
        LoadDataTag(SCID, NSCDataView.SPTag, NSCDataView)
        ViewDetails(False)
        GC.Collect()
    End Sub
    ''' <summary>
    ''' 加载OLAP表
    ''' </summary>
    Private Sub LoadOlapView()
        GridQY.Children.Clear()
        Dim NSCOlapView As New SCOlapView
        Dim Bar As New StackPanel
        Dim Panel As New DockPanel
        ' The view's markup holds only LayoutRoot, so its toolbar and data grid are created in
        ' this method.
        NSCOlapView.Tag = "OLAP"
        ' The view's markup holds only LayoutRoot: its toolbar and data grid are made here.
        Bar.Orientation = Orientation.Horizontal
        Bar.Margin = New Thickness(4)
        ' Bar is docked to the top. OLAPG is added last, so the DockPanel's default LastChildFill
        ' gives it the remaining space.
        DockPanel.SetDock(Bar, Dock.Top)
        ' Each pair is a button name and caption. Handlers are attached by position in
        ' Bar.Children, so this array must keep the same order as the four AddHandler lines below.
        For Each B As String() In {New String() {"B_Update", "刷新"}, New String() {"B_Olap", "分析"}, New String() {"B_OlapSearch", "查询"}, New String() {"B_Out", "导出"}}
            Bar.Children.Add(New Button With {.Name = B(0), .Content = B(1), .Margin = New Thickness(2), .Padding = New Thickness(8, 2, 8, 2)})
        Next
        AddHandler CType(Bar.Children(0), Button).Click, AddressOf B_Update_Click
        AddHandler CType(Bar.Children(1), Button).Click, AddressOf B_Olap_Click
        AddHandler CType(Bar.Children(2), Button).Click, AddressOf B_OlapSearch_Click
        AddHandler CType(Bar.Children(3), Button).Click, AddressOf B_Out_Click
        ' OLAPG is replaced with a new read-only grid on every call, with filtering and grouping
        ' allowed. It shares only the row header handler with the data view.
        OLAPG = New C1.WPF.DataGrid.C1DataGrid
        OLAPG.IsReadOnly = True
        OLAPG.CanUserFilter = True
        OLAPG.CanUserGroup = True
        AddHandler OLAPG.LoadedRowHeaderPresenter, AddressOf DataView_LoadedRowHeaderPresenter
        Panel.Children.Add(Bar)
        Panel.Children.Add(OLAPG)
        NSCOlapView.LayoutRoot.Children.Add(Panel)
        GridQY.Children.Add(NSCOlapView)
        GC.Collect()
    End Sub
    ''' <summary>
    ''' 加载数据图表
    ''' </summary>
    Private Sub LoadChartView()
        GridQY.Children.Clear()
        Dim NSCChartView As New SCChartView
        NSCChartView.Margin = New Thickness(0, 0, 0, 0)
        ' On this chart view, only B_Design depends on UserDesign. The refresh, output and search
        ' buttons are always wired.
        NSCChartView.Tag = "CHART"
        If UserDesign = True Then
            NSCChartView.B_Design.Visibility = Windows.Visibility.Visible
        Else
            NSCChartView.B_Design.Visibility = Windows.Visibility.Collapsed
        End If
        AddHandler NSCChartView.B_Refresh.Click, Sub(Sender As Object, E As RoutedEventArgs) B_ChartRefresh_Click()
        AddHandler NSCChartView.B_Output.Click, Sub(Sender As Object, E As RoutedEventArgs) B_ChartOutput_Click()
        AddHandler NSCChartView.B_Search.Click, AddressOf B_ChartSearch_Click
        AddHandler NSCChartView.B_Design.Click, Sub(Sender As Object, E As RoutedEventArgs) B_ChartDesign_Click()
        AddHandler NSCChartView.CC3.LoadedRowHeaderPresenter, AddressOf DataView_LoadedRowHeaderPresenter
        GridQY.Children.Add(NSCChartView)
        ' A new manager is created on each call and registers CC1 and CC2 as drop targets. A drop
        ' on either target goes to CC1_DragDrop, and the previous manager is simply replaced in
        ' _ddManager.
        _ddManager = New C1DragDropManager
        _ddManager.RegisterDropTarget(NSCChartView.CC1, True)
        _ddManager.RegisterDropTarget(NSCChartView.CC2, True)
        AddHandler _ddManager.DragDrop, AddressOf CC1_DragDrop
        GC.Collect()
    End Sub

End Class
