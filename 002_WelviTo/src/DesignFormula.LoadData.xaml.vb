' Loads the formula definitions and related metadata for one template and builds the formula
' editor's lists and trees from them. The template is named by Me.Tag, or a single formula by FID.
' On load, the control sets edition-specific visibility, then runs LoadAllData(1) as one batched
' SQLite query. After that it fills the fill-table combo boxes, the workflow node list, the
' formula list and a tree of groups and templates, and may open the editor straight on the formula
' in FID. The builders read result sets by position: 0 formulas, 1 tables, 2 groups, 3 view
' templates, 4 workflow settings. So the order of the SELECT statements must match those indices.
' Tree items carry a Tag suffix, "G" for groups and "T" for templates, which BuildingTemp strips
' to get the group id back.
Imports SpreadsheetGear.Windowing
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub DesignFormula_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded fires each time the control enters a visual tree, so the handler detaches itself
        ' to keep the lists from being built twice.
        RemoveHandler Loaded, AddressOf DesignFormula_Loaded

        TabControl1.SelectedIndex = 0
        WW = ""
        ' 基础版, 个人版 and 社交版 hide these controls and only 专业版 shows them; any other VerID leaves the
        ' visibility set in XAML.
        If VerID = VersionID.基础版 OrElse VerID = VersionID.个人版 OrElse VerID = VersionID.社交版 Then
            B_Dictionary.Visibility = Visibility.Hidden
            IsProcedure.Visibility = Visibility.Hidden
            C_ListType.Visibility = Visibility.Hidden
            C_ListSet.Visibility = Visibility.Hidden
            IsTP.Visibility = Visibility.Hidden
        ElseIf VerID = VersionID.专业版 Then
            B_Dictionary.Visibility = Visibility.Visible
            IsProcedure.Visibility = Visibility.Visible
            C_ListType.Visibility = Visibility.Visible
            C_ListSet.Visibility = Visibility.Visible
            IsTP.Visibility = Visibility.Visible
        End If
        FormulaList.IsLoading = True

        If LoadAllData(1) = False Then
            FormulaList.IsLoading = False
            Exit Sub
        End If
        ' The builders below index into Ds, so they must run only after LoadAllData(1) has
        ' replaced it.
        GetTable()
        '获取节点
        GetNodes()
        '获取表单
        GetFormulaList()
        '分组列表
        GroupList()
        '获取按钮
        GetButton()
        '获取次数
        GetFormulaCount()
        'DOWNLIST中绑定是否列表
        SetYesNo(False)

        ' Only 专业版 adds the other-sources branch, appended to TreeTemp after GroupList has cleared
        ' and filled it.
        If VerID <> VersionID.基础版 AndAlso VerID <> VersionID.个人版 AndAlso VerID <> VersionID.社交版 Then
            If VerID = VersionID.专业版 Then GroupOtherList()
        End If
        If SetTableList() = True Then
            SetLocalList()
            SetOtherList()

            FormulaList.IsLoading = False

            ' With a formula id supplied, creating new formulas is disabled and the edit handler
            ' is called directly, opening that formula for editing.
            If FID <> "" Then
                B_New.IsEnabled = False
                B_Edit_Click(B_Edit, New RoutedEventArgs)
            End If
        End If

    End Sub

#Region "载入数据"
    '载入数据
    Private Function LoadAllData(Type As Integer) As Boolean
        ClearCmdB()
        ' Types 1 and 2 both start with the formula query: all formulas of the template in Me.Tag
        ' when FID is empty, otherwise only the matching FID. Single quotes are doubled so the id
        ' stays inside the SQL literal. The CASE turns the FORMULATYPE code into a one-character
        ' TYPE label; codes not listed, such as 7, give NULL.
        If Type = 1 Or Type = 2 Then
            '表单
            If FID = "" Then
                SQL = "SELECT CASE WHEN FORMULATYPE=1 THEN '提'" &
                " WHEN FORMULATYPE=2 THEN '写'" &
                " WHEN FORMULATYPE=3 THEN '补'" &
                " WHEN FORMULATYPE=4 THEN '增'" &
                " WHEN FORMULATYPE=5 THEN '列'" &
                " WHEN FORMULATYPE=6 THEN '删'" &
                " WHEN FORMULATYPE=8 THEN '传'" &
            " END AS TYPE,FID,RID,SEQ,FORMULANAME,ISENABLE,FORMULATYPE,FORMULACONTENT,FORMULAWHERE,FILLTABLE, " &
"EXECADD, EXECEDIT,EXECVIEW,EXECCHANGE,EXECMANAGE,EXECSAVE,EXECDEL,DELETEROW,BUTTON,ISCLEARALL,ISCLEARFILL,ISSHARE,EXECSAVETYPE,ISDISTINCT,WHERESITE,ISFILLDETAIL,ISSQL,FORMULAREMARK,ISFLOW,FLOWNODES," &
"COLUMNSORT,ISPROCEDURE,ISTOP,ISGROUP,ISMS,LISTWC,EXECSUBMIT,ISTEMPTABLE,ISCLEARMATCH,ISSINGLE,ISPREVIEW,ISUL,VC,VM,VN,EXECBACK" +
" FROM SYS_FORMULA WHERE RID='" + Replace(Me.Tag, "'", "''") + "' ORDER BY SEQ;"
            Else
                SQL = "SELECT CASE WHEN FORMULATYPE=1 THEN '提'" &
                " WHEN FORMULATYPE=2 THEN '写'" &
                " WHEN FORMULATYPE=3 THEN '补'" &
                " WHEN FORMULATYPE=4 THEN '增'" &
                " WHEN FORMULATYPE=5 THEN '列'" &
                " WHEN FORMULATYPE=6 THEN '删'" &
                " WHEN FORMULATYPE=8 THEN '传'" &
            " END AS TYPE,FID,RID,SEQ,FORMULANAME,ISENABLE,FORMULATYPE,FORMULACONTENT,FORMULAWHERE,FILLTABLE, " &
"EXECADD,EXECEDIT,EXECVIEW,EXECCHANGE,EXECMANAGE,EXECSAVE,EXECDEL,DELETEROW,BUTTON,ISCLEARALL,ISCLEARFILL,ISSHARE,EXECSAVETYPE,ISDISTINCT,WHERESITE,ISFILLDETAIL,ISSQL,FORMULAREMARK,ISFLOW,FLOWNODES," &
"COLUMNSORT,ISPROCEDURE,ISTOP,ISGROUP,ISMS,LISTWC,EXECSUBMIT,ISTEMPTABLE,ISCLEARMATCH,ISSINGLE,ISPREVIEW,ISUL,VC,VM,VN,EXECBACK" &
" FROM SYS_FORMULA WHERE FID='" & Replace(FID, "'", "''") & "' ORDER BY SEQ;"
            End If
        End If
        ' Type 1 appends four more statements after the formula query, separated by semicolons,
        ' giving the five result sets in the order the builders expect.
        If Type = 1 Then
            '相关表
            SQL = SQL + "SELECT TID,TABLENAME,TABLEALIAS,TABLETYPE FROM SYS_TABLE WHERE RID='" + Replace(Me.Tag, "'", "''") + "' ORDER BY TABLETYPE,SEQ;"
            '分组
            SQL += "SELECT GID,PID,GROUPNAME,ISEXPANDED,ICO FROM SYS_GROUP ORDER BY GROUPNUMBER;"
            '视图
            If VerID = VersionID.基础版 OrElse VerID = VersionID.个人版 OrElse VerID = VersionID.社交版 Then
                ' The lower editions only see templates with TEMPLATETYPE 1.
                SQL += "SELECT RID,GID,TEMPLATENAME,ICO,TEMPLATETYPE,TITLECOLOR FROM SYS_VIEW_TEMPLATE WHERE TEMPLATETYPE=1 ORDER BY TEMPLATENUMBER ASC;"
            ElseIf VerID = VersionID.专业版 Then
                SQL += "SELECT RID,GID,TEMPLATENAME,ICO,TEMPLATETYPE,TITLECOLOR FROM SYS_VIEW_TEMPLATE ORDER BY TEMPLATENUMBER ASC;"
            End If
            SQL = SQL + "SELECT ISFLOW,WORKFLOW FROM SYS_TEMPLATE WHERE RID='" + Replace(Me.Tag, "'", "''") + "'"
        End If
        CmdB.CommandText = SQL
        CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
        CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
        Dim R = CmdB.Execute
        ' An empty ErrMsg marks success.
        If R.ErrMsg = "" Then
            ' Type 1 replaces the whole dataset. Other types replace only table 0 and refresh the
            ' formula list, keeping tables, groups and templates as they were.
            If Type = 1 Then
                Ds = R.ReaderDataSet
            Else
                Ds(0) = R.ReaderResult
                GetFormulaList()
            End If
            ' Reader results are dropped and a collection is forced so the loaded data is not held
            ' twice in memory.
            R.ReaderResult = Nothing
            R.ReaderDataSet = Nothing
            R = Nothing
            GC.Collect()
        Else
            ' On failure the message is shown with code E4009 and W is closed. Exit Function then
            ' returns the default False, which stops the Loaded handler.
            C1.WPF.C1MessageBox.Show(R.ErrMsg, MsgT3 & "E4009", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            W.Close()
            Exit Function
        End If
        Return True
    End Function

    '获取表单记录
    Private Sub GetFormulaList()
        FormulaList.ItemsSource = Ds(0).Rows.ToList
        ' The previous selection index S is restored only if it still exists; for example, S = 5
        ' with 5 rows is skipped because valid indices are 0 to 4.
        If S < Ds(0).Rows.Count Then FormulaList.SelectedIndex = S
    End Sub
#End Region

#Region "显示表"
    '显示表
    Private Sub GetTable()
        ' The handler is detached while items are rebuilt, so clearing the list and setting
        ' SelectedIndex to 0 do not fire T_FillTable_SelectedItemChanged; it is reattached at the
        ' end.
        RemoveHandler T_FillTable.SelectedItemChanged, AddressOf T_FillTable_SelectedItemChanged
        T_FillTable.Items.Clear()
        Dim cm As C1.WPF.C1ComboBoxItem
        Dim cn As C1.WPF.C1ComboBoxItem
        ' Every table goes into T_FillTable, and tables whose TABLETYPE is not 1 also go into
        ' T_FillListTable. Each item shows the alias, keeps the real table name in Tag and stores
        ' the table type in TabIndex.
        For i = 1 To Ds(1).Rows.Count
            cm = New C1.WPF.C1ComboBoxItem
            cn = New C1.WPF.C1ComboBoxItem
            cm.Content = Ds(1).Rows(i - 1)("TABLEALIAS")
            cm.Tag = Ds(1).Rows(i - 1)("TABLENAME")
            cm.TabIndex = Ds(1).Rows(i - 1)("TABLETYPE")
            Me.T_FillTable.Items.Add(cm)
            If Ds(1).Rows(i - 1)("TABLETYPE") <> 1 Then
                cn.Content = Ds(1).Rows(i - 1)("TABLEALIAS")
                cn.Tag = Ds(1).Rows(i - 1)("TABLENAME")
                cn.TabIndex = Ds(1).Rows(i - 1)("TABLETYPE")
                Me.T_FillListTable.Items.Add(cn)
            End If
        Next
        If T_FillTable.Items.Count > 0 Then T_FillTable.SelectedIndex = 0
        If T_FillListTable.Items.Count > 0 Then T_FillListTable.SelectedIndex = 0

        T_FillTable.IsEditable = False
        T_FillListTable.IsEditable = False

        AddHandler T_FillTable.SelectedItemChanged, AddressOf T_FillTable_SelectedItemChanged
    End Sub

    '分组列表
    Private Sub GroupList()
        TreeTemp.Items.Clear()
        Dim P As New StackPanel, Img As New Image, Txt As New Controls.TextBlock, B1 As SolidColorBrush = Application.Current.Resources("Foreground2"), Tv As New C1.WPF.C1TreeViewItem
        Img.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
        ' The group row with PID "-2" only supplies the root node's icon. Icon bytes are used only
        ' when longer than one byte; otherwise the default GroupICO image stays.
        Dim Row = Ds(2).Rows.Where(Function(R) R("PID") = "-2")
        If Row.Count > 0 Then
            If Row(0)("ICO") Is Nothing = False AndAlso IsDBNull(Row(0)("ICO")) = False Then
                Dim Bm As New BitmapImage, By As Byte() = Row(0)("ICO")
                If By.Length > 1 Then
                    Bm.BeginInit()
                    Bm.StreamSource = New IO.MemoryStream(By)
                    Bm.EndInit()
                    Img.Source = Bm
                End If
            End If
        End If
        Txt.Text = "全部分类"
        Txt.Foreground = B1
        Txt.Margin = New Thickness(1, 0, 0, 0)
        P.Children.Add(Img)
        P.Children.Add(Txt)
        P.Orientation = Orientation.Horizontal
        Tv.Header = P
        ' The root is tagged "-1", and BuildingGroup("-1") picks groups whose PID is "-1" as the
        ' top level.
        Tv.Tag = "-1"
        Tv.HorizontalAlignment = HorizontalAlignment.Left
        Tv.IsExpanded = True
        TreeTemp.Items.Add(Tv)
        BuildingGroup("-1", Tv)
    End Sub

    '列出所有分组
    Private Sub BuildingGroup(GID As String, Tr As C1.WPF.C1TreeViewItem)
        Dim P As StackPanel, Img As Image, Txt As Controls.TextBlock
        Dim Node As C1.WPF.C1TreeViewItem
        ' The tree is built depth-first. For each group whose PID equals GID, a node is added, its
        ' subgroups are built recursively, then BuildingTemp appends its templates. Within a
        ' group, subgroups therefore come before templates.
        For i = 1 To Ds(2).Rows.Count
            If Ds(2).Rows(i - 1)("PID") = GID Then
                P = New StackPanel
                Img = New Image
                Txt = New Controls.TextBlock
                Dim B1 As SolidColorBrush = Application.Current.Resources("Foreground2")
                Node = New C1.WPF.C1TreeViewItem
                Img.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
                If Ds(2).Rows(i - 1)("ICO") Is Nothing = False AndAlso IsDBNull(Ds(2).Rows(i - 1)("ICO")) = False Then
                    Dim Bm As New BitmapImage, By As Byte() = Ds(2).Rows(i - 1)("ICO")
                    If By.Length > 1 Then
                        Bm.BeginInit()
                        Bm.StreamSource = New IO.MemoryStream(By)
                        Bm.EndInit()
                        Img.Source = Bm
                    End If
                End If

                Txt.Text = Ds(2).Rows(i - 1)("GROUPNAME")
                Txt.Foreground = B1
                Txt.Margin = New Thickness(1, 0, 0, 0)
                P.Children.Add(Img)
                P.Children.Add(Txt)
                P.Orientation = Orientation.Horizontal
                Node.Header = P
                ' The "G" suffix marks a group node; BuildingTemp drops it to recover the GID.
                Node.Tag = Ds(2).Rows(i - 1)("GID") + "G"
                Node.IsExpanded = False
                Node.IsTabStop = True
                Tr.Items.Add(Node)
                BuildingGroup(Ds(2).Rows(i - 1)("GID"), Node)
                BuildingTemp(Node)
            End If
        Next
    End Sub

    Private Sub BuildingTemp(Tvi As C1.WPF.C1TreeViewItem)
        ' Removes the one-character suffix, so "12G" gives group id "12".
        Dim GID As String = Left(Tvi.Tag, Tvi.Tag.length - 1)
        Dim Node As C1.WPF.C1TreeViewItem, RID As String, TN As String, T As Integer
        Dim Row = Ds(3).Rows.Where(Function(Rd) Rd("GID") = GID)
        For i = 1 To Row.Count
            RID = Row(i - 1)("RID").ToString
            TN = Row(i - 1)("TEMPLATENAME").ToString
            T = Row(i - 1)("TEMPLATETYPE")
            Dim P As New StackPanel, Img As New Image, Txt As New Controls.TextBlock, B1 As SolidColorBrush = Application.Current.Resources("Foreground2")
            Node = New C1.WPF.C1TreeViewItem
            ' TEMPLATETYPE 1, 2 and 3 pick the Excel, OLAP and chart icons. Any other type has no
            ' image unless the row carries ICO bytes.
            If T = 1 Then
                Img.Source = New BitmapImage(New Uri("/Image/ExcelICO.png", UriKind.Relative))
            ElseIf T = 2 Then
                Img.Source = New BitmapImage(New Uri("/Image/OlapICO.png", UriKind.Relative))
            ElseIf T = 3 Then
                Img.Source = New BitmapImage(New Uri("/Image/ChartICO.png", UriKind.Relative))
            End If
            If Row(i - 1)("ICO") Is Nothing = False AndAlso IsDBNull(Row(i - 1)("ICO")) = False Then
                Dim Bm As New BitmapImage, By As Byte() = Row(i - 1)("ICO")
                If By.Length > 1 Then
                    Bm.BeginInit()
                    Bm.StreamSource = New IO.MemoryStream(By)
                    Bm.EndInit()
                    Img.Source = Bm
                End If
            End If
            Txt.Text = TN
            ' TITLECOLOR is read as "A,R,G,B"; for example, "255,0,128,255" gives an opaque blue.
            ' An empty string keeps the TextBlock's default foreground, and only Nothing falls
            ' back to Foreground2.
            If Row(i - 1)("TITLECOLOR") Is Nothing = False Then
                If Row(i - 1)("TITLECOLOR") <> "" Then
                    Dim Str() As String = Split(Row(i - 1)("TITLECOLOR"), ",")
                    Txt.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(Str(0), Str(1), Str(2), Str(3)))
                End If
            Else
                Txt.Foreground = B1
            End If

            Txt.VerticalAlignment = VerticalAlignment.Center
            Txt.Margin = New Thickness(1, 0, 0, 0)
            P.Children.Add(Img)
            P.Children.Add(Txt)
            P.Orientation = Orientation.Horizontal
            Node.Header = P
            ' The "T" suffix marks a template node, holding the template's RID.
            Node.Tag = RID & "T"
            Tvi.Items.Add(Node)
        Next
    End Sub

    '获取工作流节点
    Private Sub GetNodes()
        ' Only the first row of result set 4 is read. Workflow nodes are listed only when ISFLOW
        ' is true.
        If Ds(4).Rows.Count > 0 Then
            Dim ISFLOW As Boolean = Ds(4).Rows(0)("ISFLOW"), FLOWNODES As String = Ds(4).Rows(0)("WORKFLOW")
            If ISFLOW Then
                Dim ArrStr() As String
                ArrStr = Split(FLOWNODES, "|")
                Dim S() As String
                ' WORKFLOW is split on "|", and only segments containing "Type=Node" become
                ' entries. Each segment is split on "▲": field 2 gives the checkbox caption and
                ' field 1 the item's Tag, each taking the text after "=". For example,
                ' "Type=Node▲Id=7▲Text=Check" yields caption "Check" and Tag "7".
                Dim Row = ArrStr.Where(Function(S1) InStr(S1, "Type=Node") > 0)
                For i = 1 To Row.Count
                    Dim TC As New CheckBox, LI As New ListBoxItem, T() As String
                    S = Split(Row(i - 1).ToString, "▲")
                    T = Split(S(2), "=")
                    TC.Content = T(1)
                    T = Split(S(1), "=")
                    LI.Tag = T(1)
                    LI.Content = TC
                    T_Nodes.Items.Add(LI)
                Next
            End If
        End If
    End Sub

    Private Sub GroupOtherList()
        ' This branch uses a fixed grey foreground instead of the Foreground2 resource used by
        ' GroupList.
        Dim P As New StackPanel, Img As New Image, Txt As New Controls.TextBlock, B1 As New SolidColorBrush, Tv As New C1.WPF.C1TreeViewItem
        B1.Color = System.Windows.Media.Color.FromArgb(255, 88, 88, 88)
        Img.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
        Dim Row = Ds(2).Rows.Where(Function(R) R("PID") = "-2")
        If Row.Count > 0 Then
            If Row(0)("ICO") Is Nothing = False AndAlso IsDBNull(Row(0)("ICO")) = False Then
                Dim Bm As New BitmapImage, By As Byte() = Row(0)("ICO")
                If By.Length > 1 Then
                    Bm.BeginInit()
                    Bm.StreamSource = New IO.MemoryStream(By)
                    Bm.EndInit()
                    Img.Source = Bm
                End If
            End If
        End If

        Txt.Text = "其他来源"
        Txt.Foreground = B1
        Txt.Margin = New Thickness(1, 0, 0, 0)
        P.Children.Add(Img)
        P.Children.Add(Txt)
        P.Orientation = Orientation.Horizontal
        Tv.Header = P
        ' This root uses the same "-1" Tag as the "全部分类" root, so the two are told apart by
        ' position, not by Tag.
        Tv.Tag = "-1"
        Tv.HorizontalAlignment = HorizontalAlignment.Left
        Tv.IsExpanded = True
        TreeTemp.Items.Add(Tv)

        ' Two fixed child entries are added under this root, each with its own constant id.
        GroupOtherChild(Tv, "本地视图", "BAFE5928-5350-49F6-9A12-21E1C0A58309")
        GroupOtherChild(Tv, "用户建表", "BAFE5927-5351-49F6-9A12-21E1C0A58309")
    End Sub

#End Region

End Class
