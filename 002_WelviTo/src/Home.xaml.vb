' Builds a configurable dashboard page inside _ddGrid from database settings and keeps its
' bulletin and task lists current. On first load SYS_HOME_GRID resizes the grid's columns and
' rows. LoadPlug then reads the enabled SYS_PLUGIN rows in SEQ order and creates a widget for each
' recognised type, placed by 1-based cell and span columns and filled by its own loader:
' bulletins, tasks, charts, chart groups, images, image groups, video, data grids or report
' sheets. The bulletin and task grids are kept in PB and PT so menu items, double clicks and later
' loads can query them again. Opening a task goes through the shared EditTask, which checks the
' lock, status, child flows and countersign progress, locks the node and calls OpenTask, whose
' window runs a Reload callback when it closes. Later Loaded events skip the rebuild and only
' reload tasks and restart the scale animation.
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Data.Wpf
Imports System.Data.Wpf.Sqlite
Imports C1.WPF.C1Chart
Imports C1.WPF.TileView
Imports C1.WPF.MediaPlayer
Imports System.Windows.Resources
Imports System.Xaml
Imports System.Windows.Media.Animation

Partial Public Class Home
    Inherits Page

#Region "定义变量"
    ''' <summary>
    ''' Set by LoadPlug each time it creates a BULLETIN widget, so with several such rows it refers
    ''' to the grid of the last one. LoadBulletin and ViewBulletin read it directly, so they expect
    ''' LoadPlug to have created a bulletin widget first.
    ''' </summary>
    Private PB As C1.WPF.DataGrid.C1DataGrid        '通知公告
    ''' <summary>
    ''' Set by LoadPlug for a TASK widget. LoadTask does nothing while it is Nothing, so the refresh
    ''' branch of Home_Loaded also runs on layouts that have no task widget.
    ''' </summary>
    Private PT As C1.WPF.DataGrid.C1DataGrid        '工作任务
    ''' <summary>
    ''' Target of the sbScale storyboard; StartStoryboard points the storyboard at this group each
    ''' time it restarts it.
    ''' </summary>
    Private Tg As New TransformGroup                '旋转
    ''' <summary>
    ''' Row index saved by EditTask before a task window opens. LoadTask selects this index again
    ''' after it reloads, but only when it is still below the new row count: with SI = 3 and only 2
    ''' returned rows, the selection is left as the grid sets it.
    ''' </summary>
    Private SI As Integer                           '选定行
#End Region

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' SQL literal, e.g. ab'c becomes
    ''' ab''c. Convert.ToString turns Nothing into an empty string, so a missing value gives ''
    ''' rather than an error.
    ''' </summary>
    Private Shared Function SqlStr(ByVal Value As Object) As String
        Return Replace(Convert.ToString(Value), "'", "''")
    End Function

    ''' <summary>
    ''' Has two paths. With a user id and an empty grid it rebuilds the layout: column and row sizes
    ''' first, then every plugin. Otherwise, when the grid is already filled or UUID is empty, it
    ''' only reloads the task list and restarts the animation. VB's And evaluates both conditions.
    ''' </summary>
    Private Sub Home_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If UUID <> "" And _ddGrid.Children.Count = 0 Then       '如果对象集合数量为0，则加载
            ClearCmdB()
            CmdB.CommandText = "SELECT * FROM SYS_HOME_GRID"
            CmdB.ExecuteType = DbExecuteType.Reader
            ' Everywhere in this page, an empty ErrMsg is taken as success and any other text is
            ' shown to the user along with an error code.
            Dim cmdR As DbCommandExecuteResult = CmdB.Execute
            If cmdR.ErrMsg = "" Then
                ' Each row sizes one grid line. TYPE COL sets a column width and TYPE ROW sets a
                ' row height. NUMBER is 1-based and WHLEN is a size in device-independent pixels.
                For i As Integer = 0 To cmdR.ReaderResult.Rows.Count - 1
                    '加载大小设置
                    If cmdR.ReaderResult.Rows(i).Item("TYPE") = "COL" Then
                        ' NUMBER 2 with WHLEN 300 sets ColumnDefinitions(1) to 300 pixels. NUMBER
                        ' must point to a column defined in the page markup, because an index past
                        ' the defined columns raises an exception.
                        Dim RN As Integer = cmdR.ReaderResult.Rows(i).Item("NUMBER") - 1
                        Dim GW As Integer = cmdR.ReaderResult.Rows(i).Item("WHLEN")
                        ' A WHLEN of zero or less keeps the size given in markup.
                        If GW > 0 Then _ddGrid.ColumnDefinitions(RN).Width = New GridLength(GW)
                    ElseIf cmdR.ReaderResult.Rows(i).Item("TYPE") = "ROW" Then
                        Dim RN As Integer = cmdR.ReaderResult.Rows(i).Item("NUMBER") - 1
                        Dim GW As Integer = cmdR.ReaderResult.Rows(i).Item("WHLEN")
                        ' Same rule for rows: NUMBER 1 with WHLEN 0 leaves RowDefinitions(0) as
                        ' defined in markup.
                        If GW > 0 Then _ddGrid.RowDefinitions(RN).Height = New GridLength(GW)
                    End If
                Next
                ' The size table is released before LoadPlug runs its own queries.
                cmdR.ReaderResult = Nothing
                GC.Collect()
                '加载插件
                LoadPlug()
            Else
                ' The failure code E0025 is appended to the MsgT3 title so the source can be told
                ' apart from the other loaders.
                C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0025", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If

        Else
            ' Refresh path: the widgets already exist, so only the task rows are queried again. If
            ' there is no task widget, PT is Nothing and LoadTask returns at once.
            LoadTask() '加载任务
            StartStoryboard() '开始播放动画
        End If
    End Sub
    ''' <summary>
    ''' Empties the grid first so that Home_Loaded sees zero children and rebuilds the whole layout
    ''' instead of taking the task-only refresh branch.
    ''' </summary>
    Private Sub RefreshItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RefreshItem.Click
        Me._ddGrid.Children.Clear()
        Home_Loaded(Me, New System.Windows.RoutedEventArgs)
    End Sub

#Region "加载插件"
    ''' <summary>
    ''' Replaces every widget in _ddGrid with the rows of SYS_PLUGIN. Each loader it calls queries
    ''' the database as soon as its widget is created, so the work is done one plugin at a time on
    ''' the UI thread.
    ''' </summary>
    Private Sub LoadPlug()
        _ddGrid.Children.Clear()
        GC.Collect()
        ' The single Try covers the whole loop, so an exception from any one plugin (a bad URI, an
        ' unknown column value) shows E0026 and stops the creation of every later plugin in SEQ
        ' order.
        Try
            ClearCmdB()
            ' VerID 1 or 4 limits the plugins to BULLETIN, TASK, IMAGE and IMAGEGROUP; any other
            ' VerID loads every enabled type. SEQ sets the order in which children are added, and
            ' in a WPF Grid a later child is drawn above an earlier one when their cells overlap.
            If VerID = 1 Or VerID = 4 Then
                CmdB.CommandText = "SELECT * FROM SYS_PLUGIN WHERE ISENABLE='1' And (PLUGINTYPE='BULLETIN' Or PLUGINTYPE='TASK' OR PLUGINTYPE='IMAGE' OR PLUGINTYPE='IMAGEGROUP' ) ORDER BY SEQ"
            Else
                CmdB.CommandText = "SELECT * FROM SYS_PLUGIN WHERE ISENABLE='1' ORDER BY SEQ"
            End If
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CmdR As DbCommandExecuteResult = CmdB.Execute
            If CmdR.ErrMsg = "" Then
                Dim dt As New DataTable
                dt = CmdR.ReaderResult
                ' ROWS and COLS are 1-based cell positions and ROWC and COLC are spans. ROWS = 2,
                ' COLS = 1, ROWC = 1, COLC = 2 gives row index 1 and column index 0, spanning two
                ' columns. A PLUGINTYPE not listed below is skipped.
                For i As Integer = 1 To dt.Rows.Count
                    If dt.Rows(i - 1).Item("PLUGINTYPE") = "BULLETIN" Then '加载通告信息
                        Dim BulletinS As New SCBulletin
                        BulletinS.Margin = New Thickness(0)
                        Grid.SetRow(BulletinS, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(BulletinS, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(BulletinS, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(BulletinS, dt.Rows(i - 1).Item("COLC"))
                        ' The widget's maximise button, row loading and menu items are wired to
                        ' this page's handlers, so the page and not the widget decides what each
                        ' of them opens.
                        AddHandler BulletinS.B_Max.MouseLeftButtonDown, AddressOf Bulletin_B_Max_MouseLeftButtonDown
                        AddHandler BulletinS.GridBulletin.LoadedRowPresenter, AddressOf GridBulletin_LoadedRowPresenter
                        AddHandler BulletinS.LoadBulletinItem.Click, AddressOf LoadBulletinItem_Click
                        AddHandler BulletinS.ViewBulletinItem.Click, AddressOf ViewBulletinItem_Click
                        AddHandler BulletinS.MoreBulletinItem.Click, AddressOf MoreBulletinItem_Click
                        ' PB must be set before LoadBulletin runs, because LoadBulletin binds its
                        ' rows through PB.
                        PB = BulletinS.GridBulletin
                        _ddGrid.Children.Add(BulletinS)
                        LoadBulletin()
                    ElseIf dt.Rows(i - 1).Item("PLUGINTYPE") = "TASK" Then '加载任务信息
                        Dim TaskS As New SCTask
                        TaskS.Margin = New Thickness(0)
                        Grid.SetRow(TaskS, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(TaskS, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(TaskS, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(TaskS, dt.Rows(i - 1).Item("COLC"))
                        ' Same wiring as the bulletin widget: maximise, row double click and the
                        ' four menu items all go to page methods.
                        AddHandler TaskS.B_Max.MouseLeftButtonDown, AddressOf TASK_B_Max_MouseLeftButtonDown
                        AddHandler TaskS.GridTask.LoadedRowPresenter, AddressOf GridTask_LoadedRowPresenter

                        AddHandler TaskS.LoadTaskItem.Click, AddressOf LoadTaskItem_Click
                        AddHandler TaskS.EditTaskItem.Click, AddressOf EditTaskItem_Click
                        AddHandler TaskS.TaskProgItem.Click, AddressOf TaskProgItem_Click
                        AddHandler TaskS.MoreTaskItem.Click, AddressOf MoreTaskItem_Click

                        ' PT is assigned before LoadTask, which returns without a query while PT
                        ' is Nothing.
                        PT = TaskS.GridTask
                        _ddGrid.Children.Add(TaskS)
                        LoadTask()
                    ElseIf dt.Rows(i - 1).Item("PLUGINTYPE") = "CHART" Then    '加载统计图
                        ' A CHART row becomes a single chart widget, and RID selects its template
                        ' in SYS_TEMPLATE_CHART.
                        Dim ChartS As New SCChart
                        ChartS.Name = dt.Rows(i - 1).Item("ID")
                        ChartS.Margin = New Thickness(0)
                        Grid.SetRow(ChartS, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(ChartS, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(ChartS, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(ChartS, dt.Rows(i - 1).Item("COLC"))
                        ' Chart_B_Max_MouseLeftButtonDown is shared by all chart and data widgets
                        ' and reads the widget back from the sender's Tag.
                        ChartS.B_Max.Tag = ChartS            '绑定最大化按钮用到的控件
                        AddHandler ChartS.B_Max.MouseLeftButtonDown, AddressOf Chart_B_Max_MouseLeftButtonDown
                        _ddGrid.Children.Add(ChartS)
                        ' The widget is added to _ddGrid before LoadChart. When the user lacks
                        ' rights, LoadChart checks the parent: here it is a Grid, so the widget
                        ' stays in place but is disabled rather than removed.
                        LoadChart(ChartS, dt.Rows(i - 1).Item("RID"))

                    ElseIf dt.Rows(i - 1).Item("PLUGINTYPE") = "CHARTGROUP" Then    '加载统计图
                        ' A CHARTGROUP row stacks several charts in one cell. IID lists template
                        ' RIDs separated by commas, RID holds the stacking direction and WH the
                        ' size of each chart along that direction.
                        Dim SV As New ScrollViewer
                        Dim SP As New StackPanel
                        SP.Margin = New Thickness(0)
                        SP.Tag = dt.Rows(i - 1).Item("ID")
                        ' RID is converted implicitly to the Orientation enumeration, where 0 is
                        ' Horizontal and 1 is Vertical.
                        SP.Orientation = dt.Rows(i - 1).Item("RID")
                        ' Only the stacking direction gets an automatic scroll bar. The cross
                        ' direction is disabled, so the charts are sized to the cell in that
                        ' direction.
                        If SP.Orientation = Orientation.Horizontal Then
                            SV.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto '自动设置水平滚动条
                            SV.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled '自动设置垂直滚动条
                        Else
                            SV.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled '自动设置水平滚动条
                            SV.VerticalScrollBarVisibility = ScrollBarVisibility.Auto '自动设置垂直滚动条
                        End If
                        SV.Content = SP
                        SV.Margin = New Thickness(0)
                        SV.Padding = New Thickness(0)
                        Grid.SetRow(SV, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(SV, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(SV, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(SV, dt.Rows(i - 1).Item("COLC"))
                        _ddGrid.Children.Add(SV)
                        ' The StackPanel is already inside the grid when the group loads, so
                        ' LoadChart and LoadData can remove entries the user has no right to see.
                        LoadChartGroup(SP, dt.Rows(i - 1).Item("IID"), dt.Rows(i - 1).Item("WH")) '加载图表组

                    ElseIf dt.Rows(i - 1).Item("PLUGINTYPE") = "IMAGE" Then    '加载图片
                        ' The image widget is not added to the grid here; LoadImage adds it after
                        ' its query, so it still appears when the image row is missing.
                        Dim ImageS As New SCImage
                        ImageS.Tag = dt.Rows(i - 1).Item("ID")
                        ImageS.Margin = New Thickness(0)
                        Grid.SetRow(ImageS, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(ImageS, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(ImageS, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(ImageS, dt.Rows(i - 1).Item("COLC"))
                        ' ID is carried in Tag because LoadImage uses it as the PID to look up in
                        ' SYS_IMAGE.
                        LoadImage(ImageS) '加载图片
                    ElseIf dt.Rows(i - 1).Item("PLUGINTYPE") = "IMAGEGROUP" Then   ' 加载图片组
                        ' Built like a chart group, but IID lists image PIDs separated by commas
                        ' and no per-item size is applied.
                        Dim SV As New ScrollViewer
                        Dim SP As New StackPanel
                        SP.Margin = New Thickness(0)
                        SP.Tag = dt.Rows(i - 1).Item("ID")
                        SP.Orientation = dt.Rows(i - 1).Item("RID")
                        If SP.Orientation = Orientation.Horizontal Then
                            SV.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto '自动设置水平滚动条
                            SV.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled '自动设置垂直滚动条
                        Else
                            SV.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled '自动设置水平滚动条
                            SV.VerticalScrollBarVisibility = ScrollBarVisibility.Auto '自动设置垂直滚动条
                        End If
                        SV.Content = SP
                        SV.Margin = New Thickness(0)
                        SV.Padding = New Thickness(0)
                        Grid.SetRow(SV, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(SV, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(SV, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(SV, dt.Rows(i - 1).Item("COLC"))
                        _ddGrid.Children.Add(SV)
                        LoadImageGroup(SP, dt.Rows(i - 1).Item("IID")) '加载图片组
                    ElseIf dt.Rows(i - 1).Item("PLUGINTYPE") = "VIDEO" Then    '加载视频
                        ' IID must hold an absolute URI. A relative or malformed value makes the
                        ' Uri constructor throw, which ends the whole plugin loop through the
                        ' outer Catch.
                        Dim VideoS As New SCVideo
                        Dim [ME] As New C1MediaItem
                        [ME].MediaSource = New Uri(dt.Rows(i - 1).Item("IID"), UriKind.Absolute)
                        VideoS.MP.Items.Add([ME])
                        VideoS.Name = dt.Rows(i - 1).Item("ID")
                        VideoS.Margin = New Thickness(0)
                        Grid.SetRow(VideoS, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(VideoS, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(VideoS, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(VideoS, dt.Rows(i - 1).Item("COLC"))
                        _ddGrid.Children.Add(VideoS)
                    ElseIf dt.Rows(i - 1).Item("PLUGINTYPE") = "DATA" Then   '加载数据
                        ' A DATA row reuses the chart widget and shows its CC3 grid instead of a
                        ' chart. The row header handler numbers the rows from 1.
                        Dim DataSC As New SCChart
                        DataSC.Name = dt.Rows(i - 1).Item("ID")
                        DataSC.Margin = New Thickness(0)
                        Grid.SetRow(DataSC, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(DataSC, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(DataSC, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(DataSC, dt.Rows(i - 1).Item("COLC"))
                        DataSC.B_Max.Tag = DataSC            '绑定最大化按钮用到的控件
                        AddHandler DataSC.B_Max.MouseLeftButtonDown, AddressOf Chart_B_Max_MouseLeftButtonDown
                        AddHandler DataSC.CC3.LoadedRowHeaderPresenter, AddressOf DataView_LoadedRowHeaderPresenter
                        _ddGrid.Children.Add(DataSC)
                        LoadData(DataSC, dt.Rows(i - 1).Item("RID"))
                    ElseIf dt.Rows(i - 1).Item("PLUGINTYPE") = "EXCEL" Then   '加载电子表格
                        ' An EXCEL row hosts a ReportView for template RID inside the widget's
                        ' GridQY. SCE gives the report a reference back to the widget that
                        ' contains it.
                        Dim ExcelSC As New SCExcel
                        Dim ReportX As New ReportView
                        ReportX.Name = dt.Rows(i - 1).Item("ID")
                        ReportX.RID = dt.Rows(i - 1).Item("RID")
                        ReportX.TYPE = "1"
                        ReportX.ID = ""
                        ReportX.JM = "1"
                        ReportX.FDID = ""
                        ReportX.SCE = ExcelSC
                        ExcelSC.GridQY.Children.Add(ReportX)
                        ExcelSC.Margin = New Thickness(0)
                        Grid.SetRow(ExcelSC, dt.Rows(i - 1).Item("ROWS") - 1)
                        Grid.SetRowSpan(ExcelSC, dt.Rows(i - 1).Item("ROWC"))
                        Grid.SetColumn(ExcelSC, dt.Rows(i - 1).Item("COLS") - 1)
                        Grid.SetColumnSpan(ExcelSC, dt.Rows(i - 1).Item("COLC"))
                        _ddGrid.Children.Add(ExcelSC)
                    End If
                Next
                dt = Nothing
            End If
            CmdR.ReaderResult = Nothing
        Catch ex As Exception
            ' Any exception from the loop or from the plugin loaders that it triggers lands here
            ' as E0026.
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0026", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "通知公告"
    ''' <summary>
    ''' The bulletin maximise button opens the full list rather than enlarging the widget.
    ''' </summary>
    Private Sub Bulletin_B_Max_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        MoreBulletin()
    End Sub
    Private Sub LoadBulletinItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadBulletin()
    End Sub
    '加载通告信息
    Private Sub LoadBulletin()
        ClearCmdB()
        If VerID = 1 Then
            CmdB.CommandText = "SELECT ID,date(CDATE,'localtime') AS CDATE,TITLE,WINWIDTH,WINHEIGHT FROM SYS_VIEW_BULLETIN WHERE VIEWUSER LIKE'%" & SqlStr(UUID) & "%' And date(EDATE) >= " & GetDateFormat() & " ORDER BY CDATE DESC LIMIT 10"
        Else
            CmdB.CommandText = "SELECT TOP 10 ID,CONVERT(VARCHAR(100),CDATE,23) AS CDATE,TITLE,WINWIDTH,WINHEIGHT FROM SYS_VIEW_BULLETIN WHERE VIEWUSER LIKE'%" & SqlStr(UUID) & "%' And Convert(Varchar(100),EDATE,23) >= Convert(Varchar(100),GetDate(),23) ORDER BY CDATE DESC"
        End If
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        ' The grid shows its busy state while the query runs and clears it after a successful
        ' bind.
        PB.IsLoading = True
        Dim cmdR As DbCommandExecuteResult = CmdB.Execute
        If cmdR.ErrMsg = "" Then
            ' The source is cleared before the new DataRowCollection is bound so the grid drops
            ' the old rows first. Each bound item is a DataRow, which ViewBulletin reads by column
            ' name.
            PB.ItemsSource = Nothing
            PB.ItemsSource = cmdR.ReaderResult.Rows
            PB.IsLoading = False
        Else
            C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0027", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
        cmdR.ReaderResult = Nothing
        GC.Collect()
    End Sub
    Private Sub ViewBulletinItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ViewBulletin()
    End Sub
    Private Sub MoreBulletinItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        MoreBulletin()
    End Sub
    ''' <summary>
    ''' Opens the full bulletin list as a modal, fixed-size window. The window itself is handed to
    ''' the content control through W.
    ''' </summary>
    Private Sub MoreBulletin()
        Dim ChildWin As New C1.WPF.C1Window
        Dim ChildBX As New ChildBulletin
        ChildWin.Style = Application.Current.Resources("C1WindowStyle")
        ChildBX.W = ChildWin                                                    '传递窗口
        ChildWin.Content = ChildBX
        ChildWin.ShowMaximizeButton = False
        ChildWin.ShowMinimizeButton = False
        ChildWin.IsResizable = False
        ChildWin.Header = CStr(Application.Current.Resources("C_Bulletin006"))
        ChildWin.CenterOnScreen()
        ChildWin.ShowModal()
    End Sub
    ''' <summary>
    ''' Row presenters can be loaded more than once as the grid reuses them. Removing the handler
    ''' before adding it keeps one subscription per presenter, so a double click opens one window
    ''' instead of several.
    ''' </summary>
    Private Sub GridBulletin_LoadedRowPresenter(ByVal s As Object, ByVal e As C1.WPF.DataGrid.DataGridRowEventArgs)
        RemoveHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf Presenter_MouseLeftButtonDown
        AddHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf Presenter_MouseLeftButtonDown
    End Sub
    Private Sub Presenter_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' A ClickCount of 2 marks the second click of a double click, so a single click only
        ' selects the row.
        If e.ClickCount = 2 Then
            ViewBulletin()
        End If
    End Sub
    ''' <summary>
    ''' Opens the selected bulletin in a modal ChildPublish window, or shows a warning when no row
    ''' is selected. The window is 680 × 520 unless the bulletin's WINWIDTH or WINHEIGHT is above
    ''' zero: WINWIDTH 0 keeps 680, and WINWIDTH 900 gives 900.
    ''' </summary>
    Private Sub ViewBulletin()
        If PB.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Bulletin004"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' SelectedItem is the DataRow bound by LoadBulletin, so its columns are reached through
        ' late binding on Item.
        Dim ItemID As String = PB.SelectedItem.item("ID").ToString                '获取通告信息
        Dim ChildWin As New C1.WPF.C1Window
        Dim ChildBX As New ChildPublish
        ChildWin.Style = Application.Current.Resources("C1WindowStyle")
        ChildBX.T = 3
        ChildBX.ID = ItemID
        ChildBX.W = ChildWin                                                    '传递窗口
        ChildWin.Width = 680
        ChildWin.Height = 520
        If PB.SelectedItem.Item("WINWIDTH") IsNot Nothing Then
            If PB.SelectedItem.Item("WINWIDTH") > 0 Then ChildWin.Width = PB.SelectedItem.Item("WINWIDTH")
        End If
        If PB.SelectedItem.Item("WINHEIGHT") IsNot Nothing Then
            If PB.SelectedItem.Item("WINHEIGHT") > 0 Then ChildWin.Height = PB.SelectedItem.Item("WINHEIGHT")
        End If
        ChildWin.Content = ChildBX
        ChildWin.ShowMaximizeButton = False
        ChildWin.ShowMinimizeButton = False
        ChildWin.Header = CStr(Application.Current.Resources("C_Bulletin005"))
        ChildWin.CenterOnScreen()
        ChildWin.ShowModal()
    End Sub
#End Region

#Region "工作信息"
    ''' <summary>
    ''' The task maximise button opens the same full list window as the More menu item.
    ''' </summary>
    Private Sub TASK_B_Max_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        MoreTask()
    End Sub
    Private Sub MoreTaskItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        MoreTask()
    End Sub
    ''' <summary>
    ''' Keeps at most one task list window open. While ChildTL is set, further calls do nothing. The
    ''' Closed handler clears ChildTL, so the next call builds a new window. Show is non-modal, so
    ''' the home page stays usable alongside the list.
    ''' </summary>
    Private Sub MoreTask()
        If ChildTL Is Nothing Then
            Dim ChildWin As New C1.WPF.C1Window                 '声明新窗口
            ChildWin.Style = Application.Current.Resources("C1WindowStyle")
            ChildTL = New ChildTaskList
            ChildTL.W = ChildWin                                '传递窗口对象
            ChildWin.Content = ChildTL
            ChildWin.Width = 900
            ChildWin.Height = 520
            ChildWin.ShowMaximizeButton = True
            ChildWin.ShowMinimizeButton = False             '禁用最小化按钮
            ChildWin.IsResizable = True
            ChildWin.Header = CStr(Application.Current.Resources("C_HOME014"))
            ChildWin.CenterOnScreen()
            AddHandler ChildWin.Closed, Sub(s6 As Object, e6 As EventArgs) ChildTL = Nothing
            ChildWin.Show()
        End If

    End Sub
    Private Sub LoadTaskItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadTask()
    End Sub
    '加载用户任务信息
    Private Sub LoadTask()
        If UUID <> "" Then
            If Not PT Is Nothing Then
                ClearCmdB()
                CmdB.CommandText = "SELECT TOP 20 ID,RID,RRID,CONVERT(VARCHAR(100),SDATE,120) AS SDATE,DP FROM SYS_FLOWDETAIL  WHERE UUID LIKE '%" & SqlStr(UUID) & ",%' AND NT=0  ORDER BY SDATE DESC"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                ' Busy state is on during the query and is cleared after the rows are bound.
                PT.IsLoading = True
                Dim cmdR As DbCommandExecuteResult = CmdB.Execute
                If cmdR.ErrMsg = "" Then
                    PT.ItemsSource = Nothing
                    PT.ItemsSource = cmdR.ReaderResult.Rows
                    PT.IsLoading = False
                    ' Brings back the row that was selected before EditTask opened a task window,
                    ' provided the list still has that many rows.
                    If SI < cmdR.ReaderResult.Rows.Count Then
                        PT.SelectedIndex = SI
                    End If
                Else
                    C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0029", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
                cmdR.ReaderResult = Nothing
                GC.Collect()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the progress view for the flow (RRID) of the selected task in a modal, maximisable
    ''' window, or shows a warning when no row is selected.
    ''' </summary>
    Private Sub TaskProgItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If PT.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME015"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Dim ChildWin As New C1.WPF.C1Window
        Dim Child As New ChildProgress
        ChildWin.Style = Application.Current.Resources("C1WindowStyle")
        Child.RRID = PT.SelectedItem.Item("RRID").ToString
        Child.W = ChildWin
        ChildWin.Width = 905
        ChildWin.Height = 556
        ChildWin.Content = Child
        ChildWin.ShowMaximizeButton = True
        ChildWin.ShowMinimizeButton = False
        ChildWin.Header = CStr(Application.Current.Resources("C_HOME016"))
        ChildWin.CenterOnScreen()
        ChildWin.ShowModal()
    End Sub
    ''' <summary>
    ''' Same remove-then-add pattern as the bulletin grid, so a row presenter carries only one
    ''' double-click handler.
    ''' </summary>
    Private Sub GridTask_LoadedRowPresenter(ByVal s As Object, ByVal e As C1.WPF.DataGrid.DataGridRowEventArgs)
        RemoveHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf TaskPresenter_MouseLeftButtonDown
        AddHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf TaskPresenter_MouseLeftButtonDown
    End Sub
    Private Sub EditTaskItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        EditTask()
    End Sub
    ''' <summary>
    ''' Writes the lock flag LockType to the detail row FDID and records the current user in LUID.
    ''' EditTask calls it with "1" just before it opens the task window. It is Shared because the
    ''' shared EditTask uses it.
    ''' </summary>
    Private Shared Sub UpdateNodeLock(ByVal LockType As String, ByVal FDID As String)
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET ISLOCK='" & SqlStr(LockType) & "',LUID='" & SqlStr(UUID) & "' WHERE ID='" & SqlStr(FDID) & "'" '同步修改节点锁定状态
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Execute()
    End Sub
    '编辑工作任务
    Private Sub EditTask()
        SI = PT.SelectedIndex
        EditTask(PT.SelectedItem, AddressOf LoadTask)
    End Sub
    ''' <summary>
    ''' Handles the task row Task (its ID, RID and RRID) for this page and for ChildTaskList: the
    ''' checks, the node lock, then the task window. Reload runs when that window closes.
    ''' </summary>
    Friend Shared Sub EditTask(ByVal Task As Object, ByVal Reload As Action)
        ' A Task of Nothing means no row was selected; a warning is shown and nothing is locked.
        If Task Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME020"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        Dim FDID As String = Task.Item("ID").ToString '获取工作流明细ID
        ClearCmdB()
        ' Four statements run in one batch and come back in ReaderDataSet in this order: 0 holds
        ' the detail's flow, node, lock flag, locking user's name and execution mode; 1 holds the
        ' workflow text FW; 2 holds the status NT and handler TUID with that user's name; 3 holds
        ' child details whose PID contains FDID.
        SQL = "SELECT RRID,NID,ISLOCK,USERNAME,EXECMODE FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_USER.UUID = SYS_FLOWDETAIL.LUID WHERE ID='" & SqlStr(FDID) & "';"
        SQL &= "SELECT FW FROM SYS_WORKFLOW WHERE WFID=(SELECT WFID FROM SYS_FLOWDETAIL WHERE ID = '" & SqlStr(FDID) & "');"
        SQL &= "SELECT NT,TUID,USERNAME FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_USER.UUID = SYS_FLOWDETAIL.TUID WHERE ID='" & SqlStr(FDID) & "';"
        SQL &= "SELECT ID FROM SYS_FLOWDETAIL WHERE PID LIKE '%" & SqlStr(FDID) & "%'"
        CmdB.CommandText = SQL
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        Dim cmdR As DbCommandExecuteResult = CmdB.Execute()
        If cmdR.ErrMsg = "" Then
            Dim ReaderD As DataTableCollection = cmdR.ReaderDataSet
            ' If the detail row is gone nothing is shown and the method simply ends. The workflow
            ' row in set 1 is read without a count check, so the detail's WFID must match a
            ' workflow.
            If ReaderD(0).Rows.Count > 0 Then
                Dim TaskRRID As String = ReaderD(0).Rows(0).Item("RRID") '获取流程ID
                Dim NID As String = ReaderD(0).Rows(0).Item("NID")        '获取节点ID
                Dim ISLock As Boolean = ReaderD(0).Rows(0).Item("ISLOCK")   '获取锁定状态
                Dim UNAME As String = ReaderD(0).Rows(0).Item("USERNAME")
                Dim ExecMode As String = ReaderD(0).Rows(0).Item("EXECMODE")
                Dim FlowText As String = ReaderD(1).Rows(0).Item("FW")    '获取流程文本
                ' ReaderD still refers to the result tables, so sets 2 and 3 can be read below
                ' after cmdR is cleared.
                cmdR.ReaderDataSet = Nothing
                cmdR = Nothing
                GC.Collect()
                ' Any existing lock stops the edit, including a lock held by the current user, and
                ' the message names the user in LUID.
                If ISLock = True Then
                    C1.WPF.C1MessageBox.Show(CStr(Application.Current.Resources("C_HOME021")) & UNAME & CStr(Application.Current.Resources("C_HOME022")), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                    Return
                Else
                    ' NT = 1 with another handler means someone else has taken the task; NT = 2
                    ' means it is finished. NT = 0, or NT = 1 held by this user, continues. When
                    ' no status row exists, message C_HOME025 is shown instead.
                    If ReaderD(2).Rows.Count > 0 Then
                        Dim NT As Integer = ReaderD(2).Rows(0).Item("NT") '获取状态
                        Dim TUID As String = ReaderD(2).Rows(0).Item("TUID")  '获取任务处理ID
                        UNAME = ReaderD(2).Rows(0).Item("USERNAME")
                        If NT = 1 And TUID <> UUID Then
                            C1.WPF.C1MessageBox.Show(CStr(Application.Current.Resources("C_HOME021")) & UNAME & CStr(Application.Current.Resources("C_HOME022")), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                            Return
                        ElseIf NT = 2 Then
                            C1.WPF.C1MessageBox.Show(CStr(Application.Current.Resources("C_HOME023")) & UNAME & CStr(Application.Current.Resources("C_HOME024")), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                            Return
                        End If
                    Else
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME025"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                        Return
                    End If
                    ' A task that has started child flows cannot be edited here.
                    If ReaderD(3).Rows.Count > 0 Then '判断是否有子流程
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME026"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                        Return
                    End If
                    '判断模式是否为会签   
                    If ExecMode = "会签" Then
                        Dim WhereTJ As String = ""
                        ' Each matching entry is one link from FlowText whose text contains Dst=
                        ' followed by this node id.
                        Dim LinkNodeStr As IEnumerable(Of String) = GetNodeLink("Dst=" & NID, FlowText)
                        If Not LinkNodeStr Is Nothing Then
                            For i As Integer = 1 To LinkNodeStr.Count
                                ' The second field of a link (split on ▲) is split on = and its
                                ' second part is taken as the source node id. For the link text
                                ' x▲Src=N3▲Dst=N7 this gives N3.
                                Dim DN() As String = Split(Split(LinkNodeStr(i - 1), "▲")(1), "=")
                                ' The ids are quoted and separated by commas with none after the
                                ' last, e.g. links from N3 and N4 give 'N3','N4'.
                                If i = LinkNodeStr.Count Then
                                    WhereTJ &= "'" & SqlStr(DN(1)) & "'"
                                Else
                                    WhereTJ &= "'" & SqlStr(DN(1)) & "',"
                                End If
                            Next
                            If WhereTJ <> "" Then '判断其他节点被使用数是否超过选择的节点数
                                ClearCmdB()
                                CmdB.CommandText = "SELECT COUNT(ID) FROM SYS_FLOWDETAIL WHERE RRID='" & SqlStr(TaskRRID) & "' AND NT=2 AND NID IN(" & WhereTJ & ")"
                                CmdB.CommandType = DbCommandType.Text
                                CmdB.ExecuteType = DbExecuteType.Reader
                                Dim SNC As DbCommandExecuteResult = CmdB.Execute()
                                If SNC.ErrMsg = "" Then
                                    If SNC.ReaderResult.Rows.Count > 0 Then
                                        ' With 3 incoming links and a count of 2 finished details,
                                        ' 3 > 2, so the user is told to wait and nothing is
                                        ' locked. The count is of detail rows, so two finished
                                        ' details on the same node count twice.
                                        If LinkNodeStr.Count > SNC.ReaderResult.Rows(0)(0) Then
                                            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME027"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                                            Return
                                        End If
                                    End If
                                    SNC.ReaderResult = Nothing
                                    SNC = Nothing
                                    GC.Collect()
                                Else
                                    ' A failed count query also stops the edit before the node is
                                    ' locked.
                                    C1.WPF.C1MessageBox.Show(SNC.ErrMsg, MsgT3 & "E0066", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                    Return
                                End If
                            End If
                        End If
                    End If

                    ' Locking comes after every check has passed, and OpenTask uses TYPE "2" for
                    ' handling the task.
                    UpdateNodeLock("1", FDID) '锁定节点
                    OpenTask("2", CStr(Application.Current.Resources("C_HOME029")), Task, Reload)
                End If
            End If
        Else
            C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0045", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub
    ''' <summary>
    ''' Opens the record of the task row Task in ReportView with the given TYPE (2 handles the task,
    ''' 3 only shows it), in a window sized by GetWindowWH. Reload runs when the window closes.
    ''' </summary>
    Friend Shared Sub OpenTask(ByVal TYPE As String, ByVal Header As String, ByVal Task As Object, ByVal Reload As Action)
        '加载节点模板启动页
        Dim NewReportW As New C1.WPF.C1Window
        ' The template view is built before the size check below, but it is shown only when that
        ' check passes.
        Dim JSLjiashi As New ReportView '加载节点模板
        NewReportW.Style = Application.Current.Resources("C1WindowStyle")
        Dim TaskRID As String = Task.Item("RID").ToString
        Dim TaskRRID1 As String = Task.Item("RRID").ToString
        Dim FDID2 As String = Task.Item("ID").ToString '获取工作流明细ID
        ' GetWindowWH returns four strings for the template RID: width, height, whether to show
        ' the maximise button, and a title suffix.
        Dim StrWH() As String = GetWindowWH(TaskRID)
        Dim WinWidth As Integer = StrWH(0)
        Dim WinHeight As Integer = StrWH(1)
        ' A width and height of both 0 fall back to 900 × 600; if only one is 0, the stored pair
        ' is used as it is.
        If WinWidth = 0 And WinHeight = 0 Then
            WinWidth = 900
            WinHeight = 600
        End If
        ' Any result that does not have exactly four entries ends here with E0047 and no window.
        If StrWH.Length <> 4 Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME028"), MsgT3 & "E0047", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return
        End If
        JSLjiashi.TYPE = TYPE
        JSLjiashi.RID = TaskRID
        JSLjiashi.ID = TaskRRID1
        JSLjiashi.FDID = FDID2
        JSLjiashi.B_Close.Visibility = Visibility.Collapsed
        JSLjiashi.JM = "1"
        JSLjiashi.W = NewReportW
        NewReportW.Content = JSLjiashi
        NewReportW.CenterOnScreen()
        NewReportW.Width = WinWidth
        NewReportW.Height = WinHeight
        ' StrWH(2) is converted to Boolean, and resizing is allowed only when the maximise button
        ' is shown.
        NewReportW.ShowMaximizeButton = StrWH(2)
        NewReportW.IsActive = True
        NewReportW.IsResizable = NewReportW.ShowMaximizeButton
        NewReportW.Header = Header & "-" & StrWH(3).ToString
        ' Both Closed handlers run in the order they are added, so MTBClosed runs before Reload
        ' refreshes the caller's list.
        AddHandler NewReportW.WindowStateChanged, AddressOf WindowStateChanged
        AddHandler NewReportW.Closed, AddressOf MTBClosed
        AddHandler NewReportW.Closed, Sub(s1 As Object, e1 As EventArgs) Reload() '在窗口关闭时刷新任务
        NewReportW.Show()
    End Sub
    ''' <summary>
    ''' Splits the flow text on | into link entries and keeps those that contain TJ. The result is
    ''' lazy, so each Count and indexed access in EditTask filters FlowText again. With no matching
    ''' link the sequence is empty, WhereTJ stays empty and the count query is skipped.
    ''' </summary>
    Private Shared Function GetNodeLink(ByVal TJ As String, ByVal FlowText As String) As IEnumerable(Of String)
        '查询所有走向当前节点的连线
        Return Split(FlowText, "|").Where(Function(NodeLink) NodeLink.Contains(TJ))
    End Function
    ''' <summary>
    ''' A double click on a task row goes through the same checks as the Edit menu item.
    ''' </summary>
    Private Sub TaskPresenter_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            EditTask()
        End If
    End Sub
#End Region

#Region "统计图"
    '加载图表
    Private Sub LoadChart(ByVal SC As SCChart, ByVal RID As String)
        Try
            ClearCmdB()
            ' As in LoadData, the first set checks the user's REPORTADD right on the chart; the
            ' second holds its SQL, category field (CIN), series fields (CDV) and series names (CDS).
            SQL = "SELECT * FROM SYS_PURVIEW WHERE RID=@RID AND UUID=@UUID AND REPORTADD='1';"
            SQL &= "SELECT TEMPLATENAME,EXECSQL,CIN,CDV,CDS FROM SYS_TEMPLATE_CHART WHERE RID=@RID;"
            CmdB.CommandText = SQL
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.AddWithValue("@RID", RID)
            CmdB.Parameters.AddWithValue("@UUID", UUID)
            Dim cmdR As DbCommandExecuteResult = CmdB.Execute
            If cmdR.ErrMsg = "" Then
                If cmdR.ReaderDataSet(0).Rows.Count > 0 Then
                    Dim CT As DataTable = cmdR.ReaderDataSet(1)
                    cmdR.ReaderDataSet = Nothing
                    If CT.Rows.Count > 0 Then
                        SC.Title.Text = CT.Rows(0).Item("TEMPLATENAME").ToString '获取图表标题
                        ' An empty EXECSQL leaves the widget with only its title; inside a group
                        ' it stays collapsed.
                        If CT.Rows(0).Item("EXECSQL").ToString <> "" Then
                            ClearCmdB()
                            CmdB.CommandText = CT.Rows(0).Item("EXECSQL").ToString
                            CmdB.CommandType = DbCommandType.Text
                            CmdB.ExecuteType = DbExecuteType.Reader
                            cmdR = CmdB.Execute
                            If cmdR.ErrMsg = "" Then
                                ' One category per row, named by the CIN column; one series per
                                ' CDV column (comma list), labelled by the same place in CDS.
                                Dim DT2 As DataTable = cmdR.ReaderResult
                                Dim SF() As String = Split(CT.Rows(0).Item("CDV").ToString, ",")
                                Dim SA() As String = Split(CT.Rows(0).Item("CDS").ToString, ",")
                                SC.CI.BeginUpdate()
                                SC.CI.Data.Children.Clear()
                                ' ItemNames gets one label per result row, taken from the column
                                ' named in CIN, in the order the rows are returned.
                                SC.CI.Data.ItemNames = (From R In DT2.Rows Select N = R(CT.Rows(0).Item("CIN").ToString).ToString).ToArray
                                For i As Integer = 1 To SF.Length
                                    Dim DS As New DataSeries
                                    ' A series with no matching CDS entry is labelled with its
                                    ' field name. CDV A,B,C with CDS Sales,Cost gives the labels
                                    ' Sales, Cost and C.
                                    DS.Label = If(i <= SA.Length, SA(i - 1), SF(i - 1))
                                    Dim F As String = SF(i - 1).Trim
                                    ' Val reads the leading number of each cell and gives 0 when
                                    ' there is none: 12.5kg becomes 12.5, and an empty or null
                                    ' cell becomes 0.
                                    DS.ValuesSource = (From R In DT2.Rows Select V = Val(R(F).ToString)).ToArray
                                    SC.CI.Data.Children.Add(DS)
                                Next
                                SC.CI.EndUpdate()
                                ' A widget of a chart group starts collapsed and shows once drawn.
                                SC.Visibility = Visibility.Visible
                            Else
                                C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0030", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                            End If
                        End If
                    End If
                    CT = Nothing
                Else
                    ' The parent type is compared by its full name. In a group the widget
                    ' disappears, and on the main grid it stays as a disabled placeholder.
                    If SC.Parent.GetType.ToString = "System.Windows.Controls.StackPanel" Then DirectCast(SC.Parent, StackPanel).Children.Remove(SC) Else SC.IsEnabled = False : SC.Title.Text = Application.Current.Resources("C_HOME017")
                End If
            Else
                C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0032", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
            ' cmdR may be the result of the template query here rather than the rights query,
            ' since it was replaced above.
            cmdR.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0033", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Opens an 800 × 580 modal window for the widget held in the button's Tag. When the data grid
    ''' CC3 is shown, a read-only copy of it is built with the same column width and bound to the
    ''' same DataSourceView, with SimSun at size 12 and a white header.
    ''' </summary>
    Private Sub Chart_B_Max_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim NewWindow As New C1.WPF.C1Window
        Dim DataViews As New C1.WPF.DataGrid.C1DataGrid
        Dim SCC As SCChart = sender.tag                     '获取发送者对象
        '统计图信息
        If SCC.CC3.Visibility <> Visibility.Collapsed Then
            DataViews.CanUserAddRows = False
            DataViews.CanUserEditRows = False
            DataViews.GridLinesVisibility = C1.WPF.DataGrid.DataGridGridLinesVisibility.All
            DataViews.ColumnWidth = SCC.CC3.ColumnWidth
            DataViews.ItemsSource = SCC.CC3.DataSourceView
            DataViews.FontSize = 12
            DataViews.FontFamily = New System.Windows.Media.FontFamily("SimSun")
            DataViews.HeaderBackground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 255, 255))
            NewWindow.Content = DataViews
            NewWindow.Header = CStr(Application.Current.Resources("C_HOME019"))
        End If

        NewWindow.Style = Application.Current.Resources("C1WindowStyle")
        NewWindow.ShowMinimizeButton = False
        NewWindow.Width = 800             '设置宽
        NewWindow.Height = 580            '设置高
        NewWindow.CenterOnScreen()          '设置居中
        NewWindow.ShowModal()              '以对话框的方式显示
    End Sub
    Private Sub CDS_PlotElementLoaded(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    ''' <summary>
    ''' Stops the application's sbScale storyboard, points it at Tg and starts it again from the
    ''' beginning. Any exception, including a missing sbScale resource (TryCast gives Nothing), is
    ''' ignored so that loading the page is not interrupted.
    ''' </summary>
    Private Sub StartStoryboard()
        Try
            If Tg Is Nothing = False Then
                Dim sbScale As Storyboard
                sbScale = TryCast(Application.Current.Resources("sbScale"), Storyboard)
                sbScale.Stop()
                Storyboard.SetTarget(sbScale, Tg)
                sbScale.Begin()
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "图表组"
    '加载图表组
    Private Sub LoadChartGroup(ByVal Plugin As StackPanel, ByVal IID As String, ByVal WH As Integer)
        Try
            If IID <> "" Then     '加载图表组
                ClearCmdB()
                ' The quotes are doubled first, then each comma becomes a closing quote, a comma
                ' and an opening quote, so R1,R2 becomes IN('R1','R2'). Without ORDER BY the
                ' database decides the order of the widgets.
                CmdB.CommandText = "SELECT RID,TEMPLATENAME,ISDATA FROM SYS_TEMPLATE_CHART WHERE RID IN('" & Replace(SqlStr(IID), ",", "','") & "')"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim cmdR As DbCommandExecuteResult = CmdB.Execute
                If cmdR.ErrMsg = "" Then
                    If cmdR.ReaderResult.Rows.Count > 0 Then
                        For i As Integer = 1 To cmdR.ReaderResult.Rows.Count
                            If cmdR.ReaderResult.Rows(i - 1).Item("ISDATA") = False Then
                                Dim ChartS As New SCChart
                                ChartS.Margin = New Thickness(0)
                                If Plugin.Orientation = Orientation.Vertical Then
                                    ChartS.Height = WH
                                Else
                                    ChartS.Width = WH
                                End If
                                ChartS.B_Max.Tag = ChartS
                                ' Each widget starts collapsed and is added before loading, so
                                ' LoadChart or LoadData can show it once drawn or remove it when
                                ' the user lacks the right.
                                ChartS.Visibility = Visibility.Collapsed
                                AddHandler ChartS.B_Max.MouseLeftButtonDown, AddressOf Chart_B_Max_MouseLeftButtonDown
                                Plugin.Children.Add(ChartS)
                                LoadChart(ChartS, cmdR.ReaderResult.Rows(i - 1).Item("RID"))
                            Else '加载数据
                                Dim DataS As New SCChart
                                DataS.Margin = New Thickness(0)
                                If Plugin.Orientation = Orientation.Vertical Then
                                    DataS.Height = WH
                                Else
                                    DataS.Width = WH
                                End If
                                DataS.B_Max.Tag = DataS            '绑定最大化按钮用到的控件
                                DataS.Visibility = Visibility.Collapsed
                                AddHandler DataS.B_Max.MouseLeftButtonDown, AddressOf Chart_B_Max_MouseLeftButtonDown
                                AddHandler DataS.CC3.LoadedRowHeaderPresenter, AddressOf DataView_LoadedRowHeaderPresenter
                                Plugin.Children.Add(DataS)
                                LoadData(DataS, cmdR.ReaderResult.Rows(i - 1).Item("RID"))
                            End If
                        Next
                    End If
                Else
                    ' An error here returns without releasing the result.
                    C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0061")
                    Return
                End If
                cmdR.ReaderResult = Nothing
                cmdR = Nothing
                GC.Collect()
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0034", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "加载图片"
    ''' <summary>
    ''' Shows the first SYS_IMAGE row whose PID equals the widget's Tag, decoded from IMAGEDATA.
    ''' Data of one byte or less is ignored, which leaves the image empty.
    ''' </summary>
    Private Sub LoadImage(ByVal Plugin As SCImage)
        Try
            ClearCmdB()
            CmdB.CommandText = "SELECT * FROM SYS_IMAGE WHERE PID='" & SqlStr(Plugin.Tag) & "'"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim cmdR As DbCommandExecuteResult = CmdB.Execute
            If cmdR.ErrMsg = "" Then
                Dim dt As New DataTable
                dt = cmdR.ReaderResult
                If dt.Rows.Count > 0 Then
                    Dim ImageSource As New System.Windows.Media.Imaging.BitmapImage
                    Dim b As Byte() = dt.Rows(0).Item("IMAGEDATA")
                    If b IsNot Nothing Then
                        If b.Length > 1 Then
                            ImageSource.BeginInit()
                            ImageSource.StreamSource = New IO.MemoryStream(b)
                            ImageSource.EndInit()
                            Plugin.SC_Image.Source = ImageSource
                        End If
                    End If
                End If
                dt = Nothing
            End If
            ' The widget is added here, even after a failed query, because LoadPlug does not add
            ' IMAGE widgets itself.
            _ddGrid.Children.Add(Plugin)
            cmdR.ReaderResult = Nothing
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0035", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "加载图片组"
    ''' <summary>
    ''' Fills the StackPanel Plugin with one Image for each id in the comma list PID, keeping the
    ''' list order. Placeholders are created first, then each id is queried and its picture is set
    ''' on every child whose Tag matches.
    ''' </summary>
    Private Sub LoadImageGroup(ByVal Plugin As StackPanel, ByVal PID As String)
        Try
            Dim IIDS As String() = Split(PID, ",")
            ' The GUID is appended to each id to form the tags used in this call. A repeated id
            ' (a,a) gives the same tag twice, so both placeholders get the picture.
            Dim R As String = Guid.NewGuid.ToString
            For i As Integer = 1 To IIDS.Count
                Dim Img As New Image
                Img.Tag = IIDS(i - 1) & R
                Img.Margin = New Thickness(0)
                Plugin.Children.Add(Img)
            Next
            For i As Integer = 1 To IIDS.Count
                ClearCmdB()
                CmdB.CommandText = "SELECT * FROM SYS_IMAGE WHERE PID ='" & SqlStr(IIDS(i - 1)) & "'"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim CmdR As DbCommandExecuteResult = CmdB.Execute
                If CmdR.ErrMsg = "" Then
                    Dim dt As New DataTable
                    dt = CmdR.ReaderResult
                    Dim ImageSource As New System.Windows.Media.Imaging.BitmapImage
                    If dt.Rows.Count > 0 Then '循环匹配tag
                        Dim Bytes As Byte() = dt.Rows(0).Item("IMAGEDATA")
                        If Bytes IsNot Nothing Then
                            If Bytes.Length > 1 Then
                                ImageSource.BeginInit()
                                ImageSource.StreamSource = New IO.MemoryStream(Bytes)
                                ImageSource.EndInit()
                                ' Every child of Plugin is an Image created in the first loop, so
                                ' the cast holds.
                                For Ii As Integer = 1 To Plugin.Children.Count
                                    Dim S As Image = Plugin.Children(Ii - 1)
                                    If S.Tag = IIDS(i - 1) & R Then S.Source = ImageSource
                                Next
                            End If
                        End If
                    End If
                    dt = Nothing
                End If
                CmdR.ReaderResult = Nothing
            Next
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0036", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "数据"
    ''' <summary>
    ''' Shows the data template RID in the CC3 grid of SC. It checks the same REPORTADD right as
    ''' LoadChart, then reads the templates marked ISDATA in TEMPLATENUMBER order. The title is
    ''' taken from the template row, and an empty EXECSQL stops the loop.
    ''' </summary>
    Private Sub LoadData(ByVal SC As SCChart, ByVal RID As String)
        Try
            ClearCmdB()
            SQL = "SELECT * FROM SYS_PURVIEW WHERE RID='" & SqlStr(RID) & "' AND UUID='" & SqlStr(UUID) & "' AND REPORTADD='1';"
            SQL &= "Select TEMPLATENAME,EXECSQL FROM SYS_TEMPLATE_CHART Where RID='" & SqlStr(RID) & "' And ISDATA = '1' Order By TEMPLATENUMBER;"
            CmdB.CommandText = SQL
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim cmdR As DbCommandExecuteResult = CmdB.Execute
            If cmdR.ErrMsg = "" Then
                If cmdR.ReaderDataSet(0).Rows.Count > 0 Then
                    ' Inside this block SQL names the template table and hides the module-level
                    ' SQL text used to build the batch above.
                    Dim SQL As DataTable = cmdR.ReaderDataSet(1)
                    cmdR.ReaderDataSet = Nothing
                    For i As Integer = 1 To SQL.Rows.Count
                        SC.Title.Text = SQL.Rows(i - 1).Item("TEMPLATENAME").ToString '获取图表标题
                        If SQL.Rows(i - 1).Item("EXECSQL") = "" Then
                            SQL = Nothing
                            GC.Collect()
                            Exit For
                        End If
                        ' CC3.Tag keeps the query text, and CI is hidden so that only the data
                        ' grid shows.
                        SC.CC3.Tag = SQL.Rows(i - 1).Item("EXECSQL")
                        SC.CI.Visibility = Visibility.Collapsed
                        SC.CC3.Visibility = Visibility.Visible
                        SC.Visibility = Visibility.Visible
                        SC.CC3.IsLoading = True
                        ClearCmdB()
                        CmdB.CommandText = SQL.Rows(i - 1).Item("EXECSQL").ToString
                        CmdB.CommandType = DbCommandType.Text
                        CmdB.ExecuteType = DbExecuteType.Reader
                        cmdR = CmdB.Execute
                        If cmdR.ErrMsg = "" Then
                            Dim DT2 As DataTable = cmdR.ReaderResult
                            cmdR.ReaderResult = Nothing
                            ' The result table is converted by ToObjectList before binding.
                            SC.CC3.ItemsSource = DT2.ToObjectList
                            SC.CC3.IsLoading = False
                            SQL = Nothing
                            GC.Collect()
                        Else
                            SC.CC3.IsLoading = False
                            C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0030", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        End If
                    Next
                Else
                    ' Same rule as LoadChart: removed from a group, disabled with title C_HOME017
                    ' elsewhere.
                    If SC.Parent.GetType.ToString = "System.Windows.Controls.StackPanel" Then DirectCast(SC.Parent, StackPanel).Children.Remove(SC) Else SC.IsEnabled = False : SC.Title.Text = Application.Current.Resources("C_HOME017")
                End If
            Else
                C1.WPF.C1MessageBox.Show(cmdR.ErrMsg, MsgT3 & "E0032", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
            cmdR.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0033", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Row numbers are 1-based: the row at Index 0 shows 1 in its header. The header is rebuilt
    ''' each time a row header presenter loads.
    ''' </summary>
    Private Sub DataView_LoadedRowHeaderPresenter(ByVal sender As Object, ByVal e As DataGridRowEventArgs)
        Dim NumT As New TextBlock
        NumT.Text = CInt(e.Row.Index + 1).ToString
        NumT.VerticalAlignment = System.Windows.VerticalAlignment.Center
        NumT.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        e.Row.HeaderPresenter.Content = NumT
    End Sub

#End Region

End Class
