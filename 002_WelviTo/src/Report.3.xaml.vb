Imports System.Data.Wpf.Sqlite
Imports System.Windows.Input
Imports C1.WPF

Partial Public Class Report
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Turns a formula written with Chinese keywords into SQL text through ordered, literal string
    ''' replacements, so the order of the lines is part of the result.
    ''' </summary>
    Private Function ReplaceFieldName(ByVal Text As String) As String
        ' The connectives need a space on both sides. A field alias that merely contains these
        ' words, such as "[或者金额]", is left alone.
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
        Text = Replace(Text, "年份(", "strftime('%Y',")
        Text = Replace(Text, "月份(", "strftime('%m',")
        Text = Replace(Text, "日期(", "strftime('%d',")
        Text = Replace(Text, "取年初(", "strftime('%d,")
        Text = Replace(Text, "取年末(", "DBO.GETSW(2,")
        Text = Replace(Text, "取月初(", "DBO.GETSW(3,")
        Text = Replace(Text, "取月末(", "DBO.GETSW(4,")
        Text = Replace(Text, "取格式年份(", "DBO.GETDF(1,")
        Text = Replace(Text, "取格式年月(", "DBO.GETDF(2,")
        Text = Replace(Text, "取格式日期(", "DBO.GETDF(3,")
        Text = Replace(Text, "取季度(", "DATEPART(Q,")
        Text = Replace(Text, "取周数(", "DATEPART(WK,")
        Text = Replace(Text, "取星期(", "DATEPART(W,")
        Text = Replace(Text, "取天数(", "DATEPART(Y,")
        Text = Replace(Text, "取小时(", "DATEPART(HH,")
        Text = Replace(Text, "取分钟(", "DATEPART(MI,")
        Text = Replace(Text, "取秒(", "DATEPART(SS,")
        Text = Replace(Text, "取毫秒(", "DATEPART(MS,")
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
        ' Runs after the Chinese-to-SQL pass on purpose: it rewrites that pass's own output, e.g.
        ' "日期间隔(d, a, b)" becomes "Datediff(d, a, b)" and then "DATEDIFFS('D', a, b)". Moving
        ' these lines above it would leave those calls unconverted.
        Text = Replace(Text, "Datediff(Y", "DATEDIFFS('D'")
        Text = Replace(Text, "Datediff(d", "DATEDIFFS('D'")
        Text = Replace(Text, "datediff(day", "DATEDIFFS('D'")
        Text = Replace(Text, "DateAdd(d,", "DATEAS(")
        Text = Replace(Text, "DateAdd(m,", "DATEAM(")
        Text = Replace(Text, "DateAdd(yy,", "DATEAY(")
        ' Replace compares binary here, so matching is case-sensitive. Each spelling of the prefix
        ' needs its own line.
        Text = Replace(Text, "DBO.GETPYM(", "GETPYM(")
        Text = Replace(Text, "dbo.GetPYM(", "GETPYM(")
        Text = Replace(Text, "dbo.GETDF(", "GETDF(")
        Text = Replace(Text, "DBO.GETDF(", "GETDF(")
        ' Maps bracketed field aliases to column names after all keyword passes, e.g. "[填报人] 并且
        ' [金额] > 0" becomes "[CUNAME] AND [<FIELDNAME of 金额>] > 0". Needs Ds to hold
        ' SYS_VIEW_TABLEFIELD. An empty table leaves the text unchanged.
        For LoopCount = 1 To Ds.Tables("SYS_VIEW_TABLEFIELD").Rows.Count
            Text = Replace(Text, "[" + Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(LoopCount - 1)("FIELDALIAS") + "]", "[" + Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(LoopCount - 1)("FIELDNAME") + "]")
        Next
        Return Text
    End Function

    Private Sub GetOLAPProperty(ByVal RID As String)

    End Sub

    Private Sub OlapPreview(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 1 Then
        End If
    End Sub

    '获取透视源数据
    Private Sub GetOLAPSource(ByVal RID As String)

    End Sub

    '透视分析
    Private Sub OLAPAnalysis()
    End Sub

    Private Sub LoadChartData(ByVal RID As String)

    End Sub

    Private Sub CDS_PlotElementLoaded(sender As Object, e As EventArgs)
    End Sub

    Private Sub StartStoryboard()

    End Sub

    Private Sub RefreshTreeItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        InitializeTree(False)
    End Sub

    Private Sub InsertTempItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim TreeView As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If Not TreeView.SelectedItem Is Nothing Then
            ' New templates can only be created under a group node.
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

    Private Sub EditTemp()
        Dim TreeView As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If Not TreeView.SelectedItem Is Nothing Then
            '模板TAG
            Dim dtType As String = Right(TreeView.SelectedItem.Tag, 1)
            '模板RID
            Dim TreeTempRID As String
            ' A Tag is the template RID plus one trailing type character. "G" marks a group node.
            ' For any other node the RID is the Tag minus its last character, e.g. "A7X" gives
            ' "A7".
            TreeTempRID = Left(TreeView.SelectedItem.Tag, TreeView.SelectedItem.Tag.length - 1)
            ' Editing is only offered in the zh-Hans interface. This check runs before the node
            ' type check.
            If Not SysLang = "zh-Hans" Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Support"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                Exit Sub
            End If
            If dtType = "G" Then
                C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report111"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                ' Stored in the page field rather than a local, so the RID outlives this call.
                RID = TreeTempRID
                ' A failed lock check stops here, before any navigation or log entry.
                If Not GetTempUID(RID) Then
                    C1MessageBox.Show(CType(System.Windows.Application.Current.Resources("C_Report079"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                    Exit Sub
                End If
                '编辑报表
                If PartingTree(TreeView.SelectedItem, 5) = "1" Then
                    '跳转到报表设计页面
                    NavigationService.Navigate(New Uri("/WelviTo;component/Design/DesignView.xaml?RID=" + RID + "&Type=0&ID=0&GID=" + MGID, UriKind.Relative))
                ElseIf PartingTree(TreeView.SelectedItem, 5) = "2" Then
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
            ' A fresh non-negative number on every delete, appended to the prompt text, so no two
            ' confirmations show the same value.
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
            ' The handler is attached to a new Prompt each time, so handlers never stack up across
            ' deletes.
            AddHandler PromptContent.OKButton.Click, AddressOf PromptContentOKButton
            PromptWindow.ShowModal()
        End If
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
            ' Only report templates (type "1") can be cleared. OLAP and chart templates stop here,
            ' before the lock check.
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
        ' Same zh-Hans restriction as editing, but here it runs before any selection check.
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
            ' The RID reaches the property dialog through the window Tag, not through the content.
            ChildPropertyWindow.Tag = RID
            ' If PartingTree returns anything other than 1 to 3, TempType keeps its default.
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
        Dim Dc As New C1.WPF.C1Window()
        Dim DicContetn = New Dictionary()
        Dc.Style = System.Windows.Application.Current.Resources("C1WindowStyle")
        Dc.Content = DicContetn
        Dc.CenterOnScreen()
        Dc.IsActive = False
        Dc.IsResizable = False
        Dc.ShowMaximizeButton = False
        ' Unlike the template dialogs, the dictionary window can be minimized. WindowStateChanged
        ' and MTBClosed react to that and to closing.
        Dc.ShowMinimizeButton = True
        Dc.Header = CType(System.Windows.Application.Current.Resources("P_Report009"), String)
        Dc.HeaderFontSize = 14
        AddHandler Dc.WindowStateChanged, AddressOf WindowStateChanged
        AddHandler Dc.Closed, AddressOf MTBClosed
        Dc.ShowModal()
    End Sub

End Class
