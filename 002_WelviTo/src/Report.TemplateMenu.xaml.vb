' Runs the template tree's menu commands on the report page (new, edit, delete, clear data,
' properties, dictionary), loads the data behind OLAP and chart templates, and turns Chinese
' condition text into SQL. The commands read the selected node of the tree in GridGT.Children(0).
' Its Tag is a RID plus one trailing character, where "G" marks a group, so the RID is the Tag
' without its last character. Handlers store that RID in the page-level RID field, which later
' steps such as the delete prompt's OK read back. Every query goes through the shared CmdB after
' ClearCmdB. The two loaders set ILC once they finish, whatever the outcome.
Imports System.Data.Wpf.Sqlite
Imports System.Windows.Input
Imports C1.WPF

Partial Public Class Report
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Rewrites condition text in a fixed order of plain, case-sensitive Replace calls. Chinese
    ''' operators and function names become SQL, then a second pass rewrites some of the SQL just
    ''' produced, and last each field alias in brackets becomes its stored field name. Operators
    ''' carry their surrounding spaces or an opening parenthesis, so a word inside a longer one is
    ''' not caught.
    ''' </summary>
    Private Function ReplaceFieldName(ByVal Text As String) As String
        Text = Replace(Text, " 并且 ", " AND ")
        Text = Replace(Text, " 或者 ", " OR ")
        Text = Replace(Text, " 形如 ", " LIKE ")
        Text = Replace(Text, " 不属于 ", " NOT IN ")
        Text = Replace(Text, " 不属于(", " NOT IN(")
        Text = Replace(Text, " 属于 ", " IN ")
        Text = Replace(Text, " 属于(", " IN(")
        Text = Replace(Text, "[填报人]", "[CUNAME]")
        Text = Replace(Text, "[填报日期]", "[CDATE]")
        Text = Replace(Text, "[最后修改人]", "[EUNAME]")
        Text = Replace(Text, "[最后修改日期]", "[EDATE]")
        ' These three must run before 年份(, 月份( and 日期( below. 取格式年份( contains 年份(, and 取格式日期(
        ' contains 日期(, so the shorter key would otherwise break the longer one first.
        Text = Replace(Text, "取格式年份(", "DBO.GETDF(1,")
        Text = Replace(Text, "取格式年月(", "DBO.GETDF(2,")
        Text = Replace(Text, "取格式日期(", "DBO.GETDF(3,")
        Text = Replace(Text, "年份(", "strftime('%Y',")
        Text = Replace(Text, "月份(", "strftime('%m',")
        Text = Replace(Text, "日期(", "strftime('%d',")
        Text = Replace(Text, "取年初(", "DBO.GETSW(1,")
        Text = Replace(Text, "取年末(", "DBO.GETSW(2,")
        Text = Replace(Text, "取月初(", "DBO.GETSW(3,")
        Text = Replace(Text, "取月末(", "DBO.GETSW(4,")
        Text = Replace(Text, "取季度(", "DATEPART(Q,")
        Text = Replace(Text, "取周数(", "DATEPART(WK,")
        Text = Replace(Text, "取星期(", "DATEPART(W,")
        Text = Replace(Text, "取天数(", "DATEPART(Y,")
        Text = Replace(Text, "取小时(", "DATEPART(HH,")
        Text = Replace(Text, "取分钟(", "DATEPART(MI,")
        Text = Replace(Text, "取秒(", "DATEPART(SS,")
        Text = Replace(Text, "取毫秒(", "DATEPART(MS,")
        ' 日期加减( and 日期间隔( only reach DateAdd( and Datediff( here. The lines further down turn some
        ' of those into the database's own functions, so this order must stay.
        Text = Replace(Text, "日期加减(", "DateAdd(")
        Text = Replace(Text, "日期间隔(", "Datediff(")
        Text = Replace(Text, "取日期部分(", "Convert(")
        Text = Replace(Text, "字符长度(", "LEN(")
        Text = Replace(Text, "取文本左边(", "LEFT(")
        Text = Replace(Text, "取文本右边(", "RIGHT(")
        Text = Replace(Text, "取部分文本(", "SUBSTRING(")
        Text = Replace(Text, "查找文本(", "CHARINDEX(")
        Text = Replace(Text, "文本替换(", "Replace(")
        Text = Replace(Text, "去除文本中左空格(", "Ltrim(")
        Text = Replace(Text, "去除文本中右空格(", "Rtrim(")
        Text = Replace(Text, "数值转字符(", "CAST(")
        Text = Replace(Text, "日期转字符(", "CONVERT(VARCHAR")
        Text = Replace(Text, "字符转日期型(", "CONVERT(DATETIME")
        Text = Replace(Text, "字符转数值型(", "CONVERT(Decimal")
        Text = Replace(Text, "转为大写字符(", "Upper(")
        Text = Replace(Text, "转为小写字符(", "Lower(")
        ' Second pass over the results above: "日期间隔(d,[A],[B])" becomes "Datediff(d,[A],[B])" and
        ' then "DATEDIFFS('D',[A],[B])". "日期加减(m,1,[A])" ends as "DATEAM(1,[A])". A unit of Y is
        ' mapped to 'D' as well.
        Text = Replace(Text, "Datediff(Y", "DATEDIFFS('D'")
        Text = Replace(Text, "Datediff(d", "DATEDIFFS('D'")
        Text = Replace(Text, "datediff(day", "DATEDIFFS('D'")
        Text = Replace(Text, "DateAdd(d,", "DATEAS(")
        Text = Replace(Text, "DateAdd(m,", "DATEAM(")
        Text = Replace(Text, "DateAdd(yy,", "DATEAY(")
        ' Removes the schema prefix added above, so "取格式年份([A])" goes to "DBO.GETDF(1,[A])" and
        ' finally to "GETDF(1,[A])".
        Text = Replace(Text, "DBO.GETPYM(", "GETPYM(")
        Text = Replace(Text, "dbo.GetPYM(", "GETPYM(")
        Text = Replace(Text, "dbo.GETDF(", "GETDF(")
        Text = Replace(Text, "DBO.GETDF(", "GETDF(")
        ' Runs after the fixed names, so [填报人] etc. are already [CUNAME] etc. Each row of Ds's
        ' SYS_VIEW_TABLEFIELD swaps "[FIELDALIAS]" for "[FIELDNAME]". A row whose alias is [金额]
        ' and name is F3 turns "[金额] > 0" into "[F3] > 0".
        For LoopCount = 1 To Ds.Tables("SYS_VIEW_TABLEFIELD").Rows.Count
            Text = Replace(Text, "[" + Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(LoopCount - 1)("FIELDALIAS") + "]", "[" + Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(LoopCount - 1)("FIELDNAME") + "]")
        Next
        Return Text
    End Function

    ''' <summary>
    ''' The OLAP template's settings the view uses: the search button shows when the template allows
    ''' the advanced search (ISAS).
    ''' </summary>
    Private Sub GetOLAPProperty(ByVal RID As String)
        ' CmdB is shared by every query on the page, so each use calls ClearCmdB first and then
        ' sets its text, type and parameters again.
        ClearCmdB()
        CmdB.CommandText = "SELECT ISAS FROM SYS_TEMPLATE_OLAP WHERE RID=@RID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim CR As DbCommandExecuteResult = CmdB.Execute()
        If CR.ErrMsg <> "" Then
            C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3016", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        ElseIf CR.ReaderResult.Rows.Count > 0 Then
            CType(LogicalTreeHelper.FindLogicalNode(GridQY.Children(0), "B_OlapSearch"), Button).Visibility = If(CR.ReaderResult.Rows(0)("ISAS") = True, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    Private Sub OlapPreview(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 1 Then
        End If
    End Sub

    '获取透视源数据
    ''' <summary>
    ''' The OLAP template's source: the fields its main table defines (SYS_VIEW_TABLEFIELD, stored
    ''' fields under their aliases), narrowed by the search conditions kept in the grid's Tag. This
    ''' ends the template's load, so the tree is unlocked.
    ''' </summary>
    Private Sub GetOLAPSource(ByVal RID As String)
        Try
            ClearCmdB()
            CmdB.CommandText = "SELECT TABLENAME,FIELDNAME,FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE RID=@RID AND TABLETYPE=1 AND FIELDFORMULA='' ORDER BY SEQ"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.AddWithValue("@RID", RID)
            Dim CR As DbCommandExecuteResult = CmdB.Execute()
            ' No stored fields means no SELECT can be built, so the warning is shown. ErrMsg is
            ' empty here, so the error message at the end is not shown as well.
            If CR.ErrMsg = "" AndAlso CR.ReaderResult.Rows.Count = 0 Then
                C1MessageBox.Show(Application.Current.Resources("C_Report065"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            ElseIf CR.ErrMsg = "" Then
                Dim F As DataTable = CR.ReaderResult
                Dim S As String = ""
                For Each R As DataRow In F.Rows
                    ' Builds the column list with a trailing comma that the next line cuts off.
                    ' Rows (F1, 金额) and (F2, 日期) in table T give "SELECT F1 AS [金额],F2 AS [日期]
                    ' FROM T". The table name is taken from the first row only.
                    S &= R("FIELDNAME") & " AS [" & R("FIELDALIAS") & "],"
                Next
                S = "SELECT " & Left(S, S.Length - 1) & " FROM " & F.Rows(0)("TABLENAME")
                ' Wrapping the query as a subquery lets the Tag conditions refer to the aliases
                ' the user sees rather than the stored names.
                If OLAPG.Tag IsNot Nothing Then S = "SELECT * FROM (" & S & ") WHERE " & OLAPG.Tag
                ClearCmdB()
                CmdB.CommandText = S
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                CR = CmdB.Execute()
                If CR.ErrMsg = "" Then OLAPG.ItemsSource = CR.ReaderResult.Rows
            End If
            ' CR may hold either the field query's result or the data query's result by now, so
            ' this one check reports a failure from either.
            If CR.ErrMsg <> "" Then C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3018", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E3022", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        ' Set after the Try, so the tree is unlocked even when a query failed or an exception was
        ' caught.
        ILC = True
    End Sub

    '透视分析
    ''' <summary>
    ''' The plain pivot: the source rows grouped by their text columns, the other columns standing as
    ''' the values under each group.
    ''' </summary>
    Private Sub OLAPAnalysis()
        ' The text columns are passed in the grid's own column order. Columns of any other type
        ' are left out of the grouping.
        OLAPG.GroupBy(OLAPG.Columns.Where(Function(C) TypeOf C Is C1.WPF.DataGrid.DataGridTextColumn).ToArray)
    End Sub

    ''' <summary>
    ''' The chart template's data: its SQL (SYS_TEMPLATE_CHART.EXECSQL), narrowed by the search
    ''' conditions kept in CC3's Tag, fills CC3, which stands in the chart's place when the template
    ''' shows its data (ISDATA). The search button shows when the template allows it (ISAS). This
    ''' ends the template's load, so the tree is unlocked.
    ''' </summary>
    Private Sub LoadChartData(ByVal RID As String)
        ' The cast sits before the Try, so GridQY's first child must already be the chart view
        ' when this runs.
        Dim CV As SCChartView = GridQY.Children(0)
        Try
            ClearCmdB()
            CmdB.CommandText = "SELECT EXECSQL,ISDATA,ISAS FROM SYS_TEMPLATE_CHART WHERE RID=@RID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.AddWithValue("@RID", RID)
            Dim CR As DbCommandExecuteResult = CmdB.Execute()
            ' A missing template row or an empty EXECSQL skips everything silently. ErrMsg stays
            ' empty, so no message appears, and the search button and CC3 keep their old
            ' visibility.
            If CR.ErrMsg = "" AndAlso CR.ReaderResult.Rows.Count > 0 AndAlso CR.ReaderResult.Rows(0)("EXECSQL") <> "" Then
                Dim T As DataRow = CR.ReaderResult.Rows(0)
                CV.B_Search.Visibility = If(T("ISAS") = True, Visibility.Visible, Visibility.Collapsed)
                CV.CC3.Visibility = If(T("ISDATA") = True, Visibility.Visible, Visibility.Collapsed)
                Dim S As String = GetVar(T("EXECSQL"), "", "", "")
                ' As with the OLAP source, the stored SQL (after GetVar) is wrapped so the CC3.Tag
                ' conditions apply to its output columns.
                If CV.CC3.Tag IsNot Nothing Then S = "SELECT * FROM (" & S & ") WHERE " & CV.CC3.Tag
                ClearCmdB()
                CmdB.CommandText = S
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                CR = CmdB.Execute()
                If CR.ErrMsg = "" Then CV.CC3.ItemsSource = CR.ReaderResult.Rows
            End If
            If CR.ErrMsg <> "" Then C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3024", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E3029", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        ILC = True
    End Sub

    Private Sub CDS_PlotElementLoaded(sender As Object, e As EventArgs)
    End Sub

    Private Sub StartStoryboard()
        ' Does nothing until Tg has been set. The "sbScale" resource must be a Storyboard.
        If Tg Is Nothing = False Then
            Dim sb As System.Windows.Media.Animation.Storyboard = TryCast(Application.Current.Resources("sbScale"), System.Windows.Media.Animation.Storyboard)
            ' The storyboard is stopped before it is retargeted, so Begin starts it afresh on the
            ' new Tg rather than carrying on with the old target.
            sb.Stop()
            System.Windows.Media.Animation.Storyboard.SetTarget(sb, Tg)
            sb.Begin()
        End If
    End Sub

    Private Sub RefreshTreeItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        InitializeTree(False)
    End Sub

    Private Sub InsertTempItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim TreeView As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If Not TreeView.SelectedItem Is Nothing Then
            ' A template can only be made inside a group. DesignTemp takes the selected Tag minus
            ' its last character as the group's GID, which holds only for "G" nodes.
            If Not Right(TreeView.SelectedItem.Tag, 1) = "G" Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report113"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                DesignTemp()
            End If
        Else
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report112"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        End If
    End Sub
    Private Sub EditTempItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        EditTemp() '编辑模板完整代码
    End Sub

    ''' <summary>
    ''' Opens the designer for the selected template. The language check comes before the group
    ''' check, so outside zh-Hans even a group gets the unsupported message. Access goes through
    ''' GetTempUID. The designer page follows the template kind from PartingTree(…, 5): 1 report, 2
    ''' OLAP, 3 chart.
    ''' </summary>
    Private Sub EditTemp()
        Dim TreeView As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If Not TreeView.SelectedItem Is Nothing Then
            '模板TAG
            Dim dtType As String = Right(TreeView.SelectedItem.Tag, 1)
            '模板RID
            Dim TreeTempRID As String
            ' Tag is the RID plus one trailing character. Tag "abc1" gives RID "abc".
            TreeTempRID = Left(TreeView.SelectedItem.Tag, TreeView.SelectedItem.Tag.length - 1)
            If Not SysLang = "zh-Hans" Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Support"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                Exit Sub
            End If
            If dtType = "G" Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report111"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                ' The page-level RID is set before the GetTempUID check, so it keeps this value
                ' even when access is refused.
                RID = TreeTempRID
                If Not GetTempUID(RID) Then
                    C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report079"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                    Exit Sub
                End If
                '编辑报表
                If PartingTree(TreeView.SelectedItem, 5) = "1" Then
                    '跳转到报表设计页面
                    NavigationService.Navigate(New Uri("/WelviTo;component/Design/DesignView.xaml?RID=" + RID + "&Type=0&ID=0&GID=" + MGID, UriKind.Relative))
                ElseIf PartingTree(TreeView.SelectedItem, 5) = "2" Then
                    ' The report designer URI carries Type and ID, while the OLAP and chart URIs
                    ' pass only RID and GID. MGID is passed as GID in all three.
                    NavigationService.Navigate(New Uri("/Design/DesignOLAP.xaml?RID=" + RID + "&GID=" + MGID, UriKind.Relative))
                ElseIf PartingTree(TreeView.SelectedItem, 5) = "3" Then
                    NavigationService.Navigate(New Uri("/Design/ChartView.xaml?RID=" + RID + "&GID=" + MGID, UriKind.Relative))
                End If
                UserLog(CType(System.Windows.Application.Current.Resources("P_Report003"), String), RID)
            End If
        End If
    End Sub

    Private Sub DeleteTempItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim MsgText, MsgRes As String
        ' First step of a delete. Groups and empty selections are turned away, and access is
        ' checked with GetTempUID. A prompt then shows a random code, and the delete itself
        ' happens in PromptContentOKButton.
        Dim MsgTreeView As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If MsgTreeView.SelectedItem Is Nothing Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report103"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        ElseIf Right(MsgTreeView.SelectedItem.Tag, 1) = "G" Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report098"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Else
            Dim TreeItem As C1TreeViewItem = MsgTreeView.SelectedItem
            '模板RID
            RID = Left(TreeItem.Tag, TreeItem.Tag.Length - 1)
            If Not GetTempUID(RID) Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report104"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                Exit Sub
            End If
            '生成随机数
            Dim MsgNum As New Random
            ' A non-negative random integer, appended to the prompt text as the code to type back.
            Dim MsgRidom As String = CStr(MsgNum.Next())
            MsgText = CType(System.Windows.Application.Current.Resources("C_Report105"), String)
            MsgRes = CType(System.Windows.Application.Current.Resources("C_Report106"), String)
            Dim PromptWindow = New C1.WPF.C1Window()
            Dim PromptContent = New Prompt()
            PromptWindow.Style = System.Windows.Application.Current.Resources("C1WindowStyle")
            PromptWindow.Header = MsgT1
            PromptContent.W = PromptWindow
            PromptContent.Type = 1
            PromptContent.BT = MsgText & Environment.NewLine & MsgRes & MsgRidom
            PromptContent.NR = ""
            PromptWindow.Content = PromptContent
            PromptWindow.ShowMaximizeButton = False
            PromptWindow.ShowMinimizeButton = False
            PromptWindow.IsResizable = False
            PromptWindow.CenterOnScreen()
            ' A new Prompt is made on each call, so its OK button carries just this one handler.
            AddHandler PromptContent.OKButton.Click, AddressOf PromptContentOKButton
            PromptWindow.ShowModal()
        End If
    End Sub

    ''' <summary>
    ''' 新建模板
    ''' A template in the selected group: ChildTempType gives the number, the name and the kind (R1 report,
    ''' R2 OLAP, R3 chart); the template is made for its creator, who may design it (UUID). OK goes on
    ''' to design it, Return stays on the list; either way the tree is rebuilt. Cancel makes nothing.
    ''' </summary>
    Private Sub DesignTemp()
        Dim TreeView As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        Dim W As New C1.WPF.C1Window
        Dim TT As New ChildTempType
        W.Style = System.Windows.Application.Current.Resources("C1WindowStyle")
        TT.GID = Left(TreeView.SelectedItem.Tag, TreeView.SelectedItem.Tag.length - 1)
        TT.W = W
        W.Content = TT
        W.ShowMaximizeButton = False
        W.ShowMinimizeButton = False
        W.IsResizable = False
        W.Header = "新建模板"
        W.CenterOnScreen()
        ' Runs after the dialog closes. W.Tag still Nothing means Cancel, and nothing is inserted.
        ' On a failed insert the handler exits before the tree is rebuilt or any navigation
        ' happens.
        AddHandler W.Closed, Sub(s1, e1)
                                 If W.Tag Is Nothing Then Exit Sub
                                 ' The checked option picks the kind. R2 checked gives T = 2, and
                                 ' R1 or nothing checked gives 1.
                                 Dim T As Integer = If(TT.R3.IsChecked = True, 3, If(TT.R2.IsChecked = True, 2, 1))
                                 Dim NewRID As String = Guid.NewGuid.ToString
                                 ClearCmdB()
                                 ' T - 1 indexes the table array here and the URI array below, so
                                 ' both must keep the same report, OLAP, chart order. T = 2
                                 ' inserts into SYS_TEMPLATE_OLAP and later opens DesignOLAP.xaml.
                                 CmdB.CommandText = "INSERT INTO " & {"SYS_TEMPLATE", "SYS_TEMPLATE_OLAP", "SYS_TEMPLATE_CHART"}(T - 1) & "(RID,TEMPLATENUMBER,TEMPLATENAME,GID,UUID) VALUES(@RID,@TEMPLATENUMBER,@TEMPLATENAME,@GID,@UUID)"
                                 CmdB.CommandType = DbCommandType.Text
                                 CmdB.ExecuteType = DbExecuteType.NonQuery
                                 CmdB.Parameters.AddWithValue("@RID", NewRID)
                                 CmdB.Parameters.AddWithValue("@TEMPLATENUMBER", TT.T_Number.Text)
                                 CmdB.Parameters.AddWithValue("@TEMPLATENAME", TT.T_Name.Text)
                                 CmdB.Parameters.AddWithValue("@GID", TT.GID)
                                 CmdB.Parameters.AddWithValue("@UUID", UUID)
                                 Dim R As DbCommandExecuteResult = CmdB.Execute()
                                 If R.ErrMsg <> "" Then
                                     C1MessageBox.Show(R.ErrMsg, MsgT3 & "E3030", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                     Exit Sub
                                 End If
                                 UserLog("新建模板", TT.T_Name.Text)
                                 ' The tree is rebuilt before any navigation, and this happens for
                                 ' both OK (W.Tag True) and Return.
                                 InitializeTree(False)
                                 If W.Tag = True Then
                                     NavigationService.Navigate(New Uri({"/WelviTo;component/Design/DesignView.xaml?RID=" + NewRID + "&Type=0&ID=0&GID=" + MGID, "/Design/DesignOLAP.xaml?RID=" + NewRID + "&GID=" + MGID, "/Design/ChartView.xaml?RID=" + NewRID + "&GID=" + MGID}(T - 1), UriKind.Relative))
                                 End If
                             End Sub
        W.ShowModal()
    End Sub

    ''' <summary>
    ''' The template delete prompt's OK: once the code shown is typed, the template RID (set by
    ''' DeleteTempItem_Click) goes with all that hangs on it, and its data tables are dropped, as
    ''' ChildManage drops a table it removes.
    ''' </summary>
    Private Sub PromptContentOKButton(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not PromptCodeTyped(sender) Then Exit Sub
        ClearCmdB()
        ' Table names are read first because SYS_TABLE's rows are among those deleted below. After
        ' the delete the names could no longer be found.
        CmdB.CommandText = "SELECT TABLENAME FROM SYS_TABLE WHERE RID=@RID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim R As DbCommandExecuteResult = CmdB.Execute()
        If R.ErrMsg <> "" Then
            C1MessageBox.Show(R.ErrMsg, MsgT3 & "E3033", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim Tables As DataTable = R.ReaderResult
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        Dim Item As TransactionItem
        For Each T As DataRow In Tables.Rows
            Item = New TransactionItem
            ' One DROP item per table, with no parameters. IF EXISTS keeps a table that is already
            ' gone from failing the batch.
            Item.CommandText = "DROP TABLE IF EXISTS " & T("TABLENAME")
            CmdB.Transaction.Add(Item)
        Next
        Dim FIDS As String = "FID IN (SELECT FID FROM SYS_FORMULA WHERE RID=@RID)"
        ' The order matters. SYS_FIELD and the SYS_FORMULA_* rows are found through subqueries on
        ' SYS_TABLE and SYS_FORMULA, so they are deleted before those tables. All three template
        ' tables are cleared because the kind is not known here. Two data tables give 2 DROP and
        ' 18 DELETE items.
        For Each W As String In {"SYS_FIELD_EV WHERE RID=@RID", "SYS_FIELD WHERE TID IN (SELECT TID FROM SYS_TABLE WHERE RID=@RID)", "SYS_TABLE WHERE RID=@RID",
                                 "SYS_FORMULA_LIST WHERE " & FIDS, "SYS_FORMULA_FILL WHERE " & FIDS, "SYS_FORMULA_TABLE WHERE " & FIDS, "SYS_FORMULA_LIST_TREE WHERE " & FIDS,
                                 "SYS_FORMULA WHERE RID=@RID", "SYS_WORKFLOW WHERE RID=@RID", "SYS_FLOWDETAIL WHERE RID=@RID", "SYS_PURVIEW WHERE RID=@RID",
                                 "SYS_REPORT_EXTEND WHERE RID=@RID", "SYS_REPORT_GROUP WHERE RID=@RID", "SYS_REPORT_LOCK WHERE RID=@RID", "SYS_USER_QUERY WHERE RID=@RID",
                                 "SYS_TEMPLATE WHERE RID=@RID", "SYS_TEMPLATE_OLAP WHERE RID=@RID", "SYS_TEMPLATE_CHART WHERE RID=@RID"}
            Item = New TransactionItem
            Item.CommandText = "DELETE FROM " & W
            ' Each DELETE item gets its own @RID, since the items do not share the command's
            ' parameters.
            Item.Parameters.AddWithValue("@RID", RID)
            CmdB.Transaction.Add(Item)
        Next
        R = CmdB.Execute()
        If R.ErrMsg <> "" Then
            C1MessageBox.Show(R.ErrMsg, MsgT3 & "E3034", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        UserLog("删除模板", RID)
        InitializeTree(False)
    End Sub

    Private Sub ClearTempItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim MsgText, MsgRes As String
        Dim TreeView As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If TreeView.SelectedItem Is Nothing Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report097"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        ElseIf Right(TreeView.SelectedItem.Tag, 1) = "G" Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report098"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        ElseIf Right(TreeView.SelectedItem.Tag, 1) = "1" Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report098"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Else
            Dim TreeItem As C1TreeViewItem = TreeView.SelectedItem
            '模板RID
            RID = Left(TreeItem.Tag, TreeItem.Tag.Length - 1)
            ' Only templates of kind "1" (report) can have their data cleared. OLAP and chart
            ' templates are refused here, before access is checked.
            If Not PartingTree(TreeView.SelectedItem, 5) = "1" Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report101"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                Exit Sub
            End If
            '判读是否该模板是否正在维护
            If Not GetTempUID(RID) Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report102"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                Exit Sub
            End If
            '清空数据
            Dim ChildClaerDataWindow = New C1.WPF.C1Window()
            Dim ChildClaerDataContent = New ChildClaerData()
            ChildClaerDataWindow.Style = System.Windows.Application.Current.Resources("C1WindowStyle")
            ' ChildClaerData gets the RID directly and its own window through W, in a fixed 400 by
            ' 190 size.
            ChildClaerDataContent.RID = RID
            ChildClaerDataContent.W = ChildClaerDataWindow
            ChildClaerDataContent.Width = 400
            ChildClaerDataContent.Height = 190
            ChildClaerDataWindow.Content = ChildClaerDataContent
            ChildClaerDataWindow.ShowMaximizeButton = False
            ChildClaerDataWindow.ShowMinimizeButton = False
            ChildClaerDataWindow.IsResizable = False
            ChildClaerDataWindow.Header = CType(System.Windows.Application.Current.Resources("P_Report006"), String)
            ChildClaerDataWindow.CenterOnScreen()
            ChildClaerDataWindow.ShowModal()
        End If
    End Sub

    Private Sub PropertyTempItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim TreeView As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If Not SysLang = "zh-Hans" Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Support"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If TreeView.SelectedItem Is Nothing Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report097"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        ElseIf Right(TreeView.SelectedItem.Tag, 1) = "G" Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report098"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        ElseIf Right(TreeView.SelectedItem.Tag, 1) = "1" Then
            C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report098"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Else
            Dim TreeItem As C1TreeViewItem = TreeView.SelectedItem
            '模板RID
            RID = Left(TreeItem.Tag, TreeItem.Tag.Length - 1)
            '判读是否该模板是否正在维护
            If Not GetTempUID(RID) Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report079"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim ChildPropertyWindow = New C1.WPF.C1Window()
            Dim ChildPropertyContent = New ChildProperty()
            ChildPropertyWindow.Style = System.Windows.Application.Current.Resources("C1WindowStyle")
            ' The RID reaches ChildProperty through the window's Tag rather than the content.
            ChildPropertyWindow.Tag = RID
            ' TempType follows the kind from PartingTree(…, 5). For any other value it is left as
            ' ChildProperty has it.
            If PartingTree(TreeView.SelectedItem, 5) = "1" Then
                ChildPropertyContent.TempType = 1
            ElseIf PartingTree(TreeView.SelectedItem, 5) = "2" Then
                ChildPropertyContent.TempType = 2
            ElseIf PartingTree(TreeView.SelectedItem, 5) = "3" Then
                ChildPropertyContent.TempType = 3
            End If
            ChildPropertyContent.W = ChildPropertyWindow
            ChildPropertyWindow.Content = ChildPropertyContent
            ChildPropertyWindow.ShowMaximizeButton = False
            ChildPropertyWindow.ShowMinimizeButton = False
            ChildPropertyWindow.IsResizable = False
            ChildPropertyWindow.Header = CType(System.Windows.Application.Current.Resources("P_Report008"), String)
            ChildPropertyWindow.CenterOnScreen()
            ChildPropertyWindow.ShowModal()
        End If
    End Sub

    Private Sub DictionaryItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Unlike the other dialogs, this one may be minimized. Its state changes and its closing
        ' are handled by WindowStateChanged and MTBClosed.
        Dim Dc As New C1.WPF.C1Window()
        Dim DicContetn = New Dictionary()
        Dc.Style = System.Windows.Application.Current.Resources("C1WindowStyle")
        Dc.Content = DicContetn
        Dc.CenterOnScreen()
        Dc.IsActive = False
        Dc.IsResizable = False
        Dc.ShowMaximizeButton = False
        Dc.ShowMinimizeButton = True
        Dc.Header = CType(System.Windows.Application.Current.Resources("P_Report009"), String)
        Dc.HeaderFontSize = 14
        AddHandler Dc.WindowStateChanged, AddressOf WindowStateChanged
        AddHandler Dc.Closed, AddressOf MTBClosed
        Dc.ShowModal()
    End Sub

End Class
