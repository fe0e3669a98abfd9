' Builds a WPF formula editor inside a C1Window: the caller fills the public fields, then on first
' load the panel builds picker trees and puts the starting text into FormulaContent. TreeSource is
' filled from a copy of LY. TreeLocal is filled from copies of BB, the rows of GL and a fixed
' catalogue of variables, functions and operators whose contents depend on the mode string LX.
' Double-clicking a child node, or pressing one of the B_ buttons, replaces the current selection
' in FormulaContent with a text fragment and leaves the caret after it. Save writes the finished
' text into the DV column chosen by LX and closes W, while Close and Clear leave DV alone. The
' public fields are read only in the Loaded handler and on save, so they must be set before the
' panel loads.
Imports C1.WPF
Imports System.Data.Wpf.Sqlite

''' <summary>
''' Keeps no state beyond the public fields below, and everything it displays is rebuilt from them
''' in the Loaded handler.
''' </summary>
Public Class ChildContent
    ''' <summary>
    ''' Host window; both B_Save and B_Close call Close on it, so it must be assigned before either
    ''' button is pressed.
    ''' </summary>
    Public W As C1Window
    ''' <summary>
    ''' Mode string compared against literal values such as "自定义排序", "字段公式" or "文件后缀". It decides
    ''' which extra buttons and tree groups appear on load, and which DV column B_Save writes to.
    ''' </summary>
    Public LX As String
    ''' <summary>
    ''' Initial formula text, copied into FormulaContent on load.
    ''' </summary>
    Public TJ As String
    ''' <summary>
    ''' Text shown in FormulaDescription on load.
    ''' </summary>
    Public SM As String
    ''' <summary>
    ''' Row that receives the edited text on save; it is touched only for the LX values listed in
    ''' B_Save_Click.
    ''' </summary>
    Public DV As DataRow

    ''' <summary>
    ''' Tree whose first three levels are copied into TreeSource with Tags "S" and "H"; when it is
    ''' Nothing, TreeSource is collapsed instead.
    ''' </summary>
    Public LY As C1TreeView
    ''' <summary>
    ''' Tree whose first three levels are copied into TreeLocal with Tags "L" and "H"; skipped when
    ''' Nothing.
    ''' </summary>
    Public BB As C1TreeView
    ''' <summary>
    ''' Field rows; each row's FIELDALIAS becomes a bracketed child under the "所有字段" group in
    ''' TreeLocal; skipped when Nothing.
    ''' </summary>
    Public GL As IEnumerable(Of DataRow)

    ''' <summary>
    ''' Builds the trees in a fixed order, so TreeLocal lists the BB copy first, then the GL field
    ''' group, then the mode-specific groups; the text boxes are filled last.
    ''' </summary>
    Private Sub ChildContent_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' WPF can raise Loaded again when an element is re-attached to the visual tree. Detaching
        ' the handler here keeps the trees from being appended a second time.
        RemoveHandler Me.Loaded, AddressOf ChildContent_Loaded
        '*****绑定数据源*****
        If LY IsNot Nothing Then
            SetSourceList()
        Else
            ' Without a source tree the left pane is collapsed and TreeLocal gets a fixed width in
            ' its place.
            TreeSource.Visibility = Windows.Visibility.Collapsed
            TreeLocal.Width = 475
        End If

        If BB IsNot Nothing Then
            SetlocalList()
        End If

        If GL IsNot Nothing Then
            SetTableList()
        End If

        '20180702 修复，字段公式用于构建汇总字段时，有些符号无法添加到表格的BUG。
        If LX = "字段公式" Then
            ' B_96 to B_99 are made visible only in "字段公式" mode; in every other mode they keep
            ' whatever visibility they already had.
            Me.B_96.Visibility = Windows.Visibility.Visible
            Me.B_97.Visibility = Windows.Visibility.Visible
            Me.B_98.Visibility = Windows.Visibility.Visible
            Me.B_99.Visibility = Windows.Visibility.Visible
        End If

        ' Exactly one branch runs. "自定义排序" gets only the ASC/DESC group. "文件后缀" and "字段提示" get
        ' nothing more and TreeLocal is disabled, so any BB or GL items added above stay visible
        ' but no longer receive the double-click. Every other value, including "提取来源字段" and
        ' unrecognised strings, gets the full catalogue from SetOtherList.
        If LX = "自定义排序" Then
            SetOrderList()
        ElseIf LX = "文件后缀" OrElse LX = "字段提示" Then
            TreeLocal.IsEnabled = False
        Else
            SetOtherList()
        End If

        '***公式设置***
        Me.FormulaContent.Text = TJ
        Me.FormulaDescription.Text = SM
        ' A zero-length selection at Text.Length puts the caret after the last character, so the
        ' first insertion appends to TJ instead of going to the start.
        Me.FormulaContent.Select(Me.FormulaContent.Text.Length, 0)
    End Sub

    ''' <summary>
    ''' Copies LY into TreeSource three levels deep as new C1TreeViewItem objects carrying the same
    ''' Header and Uid. Fresh items are needed because a WPF element can have only one logical
    ''' parent, so LY's own items cannot be added here. Levels one and two get Tag "S" and level
    ''' three gets "H"; anything deeper is not copied.
    ''' </summary>
    Private Sub SetSourceList()
        Dim IX As Integer
        ' The loop runs from 1 to Count and indexes with IX - 1, so an empty LY leaves TreeSource
        ' with no items and no error.
        For IX = 1 To LY.Items.Count
            Dim Pre As C1TreeViewItem = New C1TreeViewItem
            Dim PY As C1TreeViewItem = LY.Items(IX - 1)

            Pre.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre.Header = PY.Header
            Pre.Uid = PY.Uid
            ' Tag "S" makes a double-click on a second-level copy insert the pair "
            ' [parent].[child] ".
            Pre.Tag = "S"

            TreeSource.Items.Add(Pre)

            Dim MX As Integer
            For MX = 1 To PY.Items.Count
                Dim Pre2 As C1TreeViewItem = New C1TreeViewItem
                Pre2.HorizontalAlignment = Windows.HorizontalAlignment.Left

                Dim PYM As C1TreeViewItem = PY.Items(MX - 1)
                Pre2.Header = PYM.Header
                Pre2.Uid = PYM.Uid
                Pre2.Tag = "S"
                Pre.Items.Add(Pre2)

                Dim GX As Integer
                For GX = 1 To PYM.Items.Count
                    Dim PreG As C1TreeViewItem = New C1TreeViewItem
                    PreG.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    Dim P3 As C1TreeViewItem = PYM.Items(GX - 1)
                    PreG.Header = P3.Header
                    PreG.Uid = P3.Uid
                    ' Third-level nodes take Tag "H", so a double-click inserts only their own
                    ' Header plus one space, with no bracketed parent.
                    PreG.Tag = "H"
                    Pre2.Items.Add(PreG)
                Next
            Next
            ' Only top-level nodes are expanded; second-level nodes stay collapsed until the user
            ' opens them.
            Pre.IsExpanded = True
        Next

    End Sub

    ''' <summary>
    ''' Performs the same three-level copy as SetSourceList, but from BB into TreeLocal. Levels one
    ''' and two get Tag "L", so a second-level node "B" under "A" inserts " 本报表.[A].[B] " on
    ''' double-click. Level three keeps Tag "H".
    ''' </summary>
    Private Sub SetlocalList()
        Dim IX As Integer
        For IX = 1 To BB.Items.Count
            Dim Pre As C1TreeViewItem = New C1TreeViewItem
            Dim PY As C1TreeViewItem = BB.Items(IX - 1)

            Pre.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre.Header = PY.Header
            Pre.Uid = PY.Uid
            Pre.Tag = "L"

            TreeLocal.Items.Add(Pre)

            Dim MX As Integer
            For MX = 1 To PY.Items.Count
                Dim Pre2 As C1TreeViewItem = New C1TreeViewItem
                Pre2.HorizontalAlignment = Windows.HorizontalAlignment.Left

                Dim PYM As C1TreeViewItem = PY.Items(MX - 1)
                Pre2.Header = PYM.Header
                Pre2.Uid = PYM.Uid
                Pre2.Tag = "L"
                Pre.Items.Add(Pre2)

                Dim GX As Integer
                For GX = 1 To PYM.Items.Count
                    Dim PreG As C1TreeViewItem = New C1TreeViewItem
                    PreG.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    Dim P3 As C1TreeViewItem = PYM.Items(GX - 1)
                    PreG.Header = P3.Header
                    PreG.Uid = P3.Uid
                    PreG.Tag = "H"
                    Pre2.Items.Add(PreG)
                Next
            Next
            ' As in SetSourceList, only the first level is expanded.
            Pre.IsExpanded = True
        Next

    End Sub

    ''' <summary>
    ''' Adds one root, "所有字段" with Tag "B", and one child per GL row whose header is the FIELDALIAS
    ''' value in square brackets. The children get an empty Tag, so double-click takes the fallback
    ''' branch: a FIELDALIAS of Amount inserts " [Amount] ". The root has no parent and so inserts
    ''' nothing.
    ''' </summary>
    Private Sub SetTableList()
        Dim Prex As New C1.WPF.C1TreeViewItem
        Prex.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Prex.Header = "所有字段"
        Prex.Uid = "所有字段"
        Prex.Tag = "B"
        TreeLocal.Items.Add(Prex)

        Dim IX As Integer
        ' When GL has no rows the loop body never runs, and the root is still added with no
        ' children.
        For IX = 1 To GL.Count
            Dim Pre As New C1.WPF.C1TreeViewItem
            Pre.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre.Header = "[" + GL(IX - 1)("FIELDALIAS") + "]"
            ' The Uid and Tag are left empty; insertion relies only on the Header built above.
            Pre.Uid = ""
            Pre.Tag = ""
            Prex.Items.Add(Pre)
        Next
    End Sub

    ''' <summary>
    ''' Appends a fixed catalogue to TreeLocal: an auto-number group read from the database, system
    ''' variables, dropdown variables, system functions, operators and fill types. The test repeated
    ''' for "自定义条件", "自定义标签" and "字段公式" trims the catalogue in those three modes. It drops the
    ''' auto-number group, the later system variables, the dropdown group, DISTINCT and GROUP BY,
    ''' and the fill-type group. Each Uid holds two parts split by "|", such as "SUM(|合计(".
    ''' Double-click inserts only the Header.
    ''' </summary>
    Private Sub SetOtherList()

        ' First of the mode checks; the auto-number group is built only outside the three
        ' restricted modes.
        If LX <> "自定义条件" AndAlso LX <> "自定义标签" AndAlso LX <> "字段公式" Then
            Dim Prex As New C1.WPF.C1TreeViewItem
            Dim Pre As New C1.WPF.C1TreeViewItem
            Prex.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Prex.Header = "自动编号"
            Prex.Uid = "自动编号"
            Prex.Tag = "B"
            Prex.HorizontalAlignment = Windows.HorizontalAlignment.Left
            ' The group node goes into the tree before the query runs, so after a query error it
            ' stays in the tree with no children.
            TreeLocal.Items.Add(Prex)

            ' CmdB is reset through KBModule.ClearCmdB before its text, execute type and command
            ' type are set. The rows come back in Res.ReaderResult, ordered by SEQ.
            KBModule.ClearCmdB()
            CmdB.CommandText = "SELECT NAME FROM SYS_AUTOID ORDER BY SEQ"
            CmdB.ExecuteType = DbExecuteType.Reader 'DataSet 改 DataReader
            CmdB.CommandType = DbCommandType.Text
            Dim Res As DbCommandExecuteResult = CmdB.Execute()
            ' An empty ErrMsg counts as success. Each NAME becomes a child whose header is the
            ' name in single quotes: a NAME of X shows as 'X', and its Tag "A" makes double-click
            ' insert " 'X' ".
            If Res.ErrMsg = "" Then
                Dim IX As Integer
                For IX = 1 To Res.ReaderResult.Rows.Count
                    Dim PreA As New C1.WPF.C1TreeViewItem
                    PreA.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    PreA.Header = "'" + Res.ReaderResult.Rows(IX - 1)("NAME").ToString() + "'"
                    PreA.Uid = "'" + Res.ReaderResult.Rows(IX - 1)("NAME").ToString() + "'|'" + Res.ReaderResult.Rows(IX - 1)("NAME").ToString() + "'"
                    PreA.Tag = "A"
                    Prex.Items.Add(PreA)
                Next
                ' Drops the reader result reference once every row has been turned into a tree
                ' item.
                Res.ReaderResult = Nothing
            Else
                ' On failure a C1MessageBox shows ErrMsg under a caption built from MsgT3 and
                ' "E4021", and SetOtherList carries on with the remaining groups.
                C1MessageBox.Show(Res.ErrMsg, MsgT3 + "E4021", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If

        ' The "系统变量" group appears in every mode that reaches SetOtherList. Its items from #当前日期
        ' down to #当前部门自定义字符3 are added unconditionally, and each Uid repeats the header on both
        ' sides of the "|".
        Dim Prex1 As New C1.WPF.C1TreeViewItem
        Dim Pre1 As C1.WPF.C1TreeViewItem
        Prex1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Prex1.Header = "系统变量"
        Prex1.Uid = "系统变量|系统变量"
        Prex1.Tag = "B"
        TreeLocal.Items.Add(Prex1)

        ' Pre1 is reused for every child; each assignment of a new C1TreeViewItem starts a
        ' separate node, so the earlier ones remain in Prex1.Items.
        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前日期"
        Pre1.Uid = "#当前日期|#当前日期"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前日期时间"
        Pre1.Uid = "#当前日期时间|#当前日期时间"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#本年天数"
        Pre1.Uid = "#本年天数|#本年天数"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#本月天数"
        Pre1.Uid = "#本月天数|#本月天数"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)


        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户ID"
        Pre1.Uid = "#当前用户ID|#当前用户ID"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户姓名"
        Pre1.Uid = "#当前用户姓名|#当前用户姓名"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户账户"
        Pre1.Uid = "#当前用户账户|#当前用户账户"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户部门"
        Pre1.Uid = "#当前用户部门|#当前用户部门"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户部门ID"
        Pre1.Uid = "#当前用户部门ID|#当前用户部门ID"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户上级部门ID"
        Pre1.Uid = "#当前用户上级部门ID|#当前用户上级部门ID"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户手机"
        Pre1.Uid = "#当前用户手机|#当前用户手机"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户邮件"
        Pre1.Uid = "#当前用户邮件|#当前用户邮件"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义字符1"
        Pre1.Uid = "#当前用户自定义字符1|#当前用户自定义字符1"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义字符2"
        Pre1.Uid = "#当前用户自定义字符2|#当前用户自定义字符2"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义字符3"
        Pre1.Uid = "#当前用户自定义字符3|#当前用户自定义字符3"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义字符4"
        Pre1.Uid = "#当前用户自定义字符4|#当前用户自定义字符4"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义字符5"
        Pre1.Uid = "#当前用户自定义字符5|#当前用户自定义字符5"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义数值1"
        Pre1.Uid = "#当前用户自定义数值1|#当前用户自定义数值1"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义数值2"
        Pre1.Uid = "#当前用户自定义数值2|#当前用户自定义数值2"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义日期1"
        Pre1.Uid = "#当前用户自定义日期1|#当前用户自定义日期1"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前用户自定义日期2"
        Pre1.Uid = "#当前用户自定义日期2|#当前用户自定义日期2"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前部门自定义字符1"
        Pre1.Uid = "#当前部门自定义字符1|#当前部门自定义字符1"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前部门自定义字符2"
        Pre1.Uid = "#当前部门自定义字符2|#当前部门自定义字符2"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "#当前部门自定义字符3"
        Pre1.Uid = "#当前部门自定义字符3|#当前部门自定义字符3"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        ' The remaining system variables, from #唯一编号 to #删除报表ID, are added only outside the three
        ' restricted modes.
        If LX <> "自定义条件" AndAlso LX <> "自定义标签" AndAlso LX <> "字段公式" Then
            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#唯一编号"
            Pre1.Uid = "#唯一编号|#唯一编号"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#唯一GUID"
            Pre1.Uid = "#唯一GUID|#唯一GUID"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#当前节点编号"
            Pre1.Uid = "#当前节点编号|#当前节点编号"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#当前报表状态"
            Pre1.Uid = "#当前报表状态|#当前报表状态"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)


            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#当前模板编号"
            Pre1.Uid = "#当前模板编号|#当前模板编号"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#当前模板名称"
            Pre1.Uid = "#当前模板名称|#当前模板名称"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#删除报表ID"
            Pre1.Uid = "#删除报表ID|#删除报表ID"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            ' Three more variables, #传递ID, #当前用户组 and #微信唯一号, are added only when VerID equals 3
            ' and LX is outside the restricted modes.
            If VerID = 3 Then
                Pre1 = New C1.WPF.C1TreeViewItem
                Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Pre1.Header = "#传递ID"
                Pre1.Uid = "#传递ID|#传递ID"
                Pre1.Tag = "B"
                Prex1.Items.Add(Pre1)

                Pre1 = New C1.WPF.C1TreeViewItem
                Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Pre1.Header = "#当前用户组"
                Pre1.Uid = "#当前用户组|#当前用户组"
                Pre1.Tag = "B"
                Prex1.Items.Add(Pre1)

                Pre1 = New C1.WPF.C1TreeViewItem
                Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Pre1.Header = "#微信唯一号"
                Pre1.Uid = "#微信唯一号|#微信唯一号"
                Pre1.Tag = "B"
                Prex1.Items.Add(Pre1)
            End If
        End If

        ' The "下拉变量" group is again left out in the three restricted modes; its items follow the
        ' same header-repeated Uid pattern as the system variables.
        If LX <> "自定义条件" AndAlso LX <> "自定义标签" AndAlso LX <> "字段公式" Then
            Prex1 = New C1.WPF.C1TreeViewItem
            Prex1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Prex1.Header = "下拉变量"
            Prex1.Uid = "下拉变量|下拉变量"
            Prex1.Tag = "B"
            TreeLocal.Items.Add(Prex1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认性别"
            Pre1.Uid = "#默认性别|#默认性别"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认是否"
            Pre1.Uid = "#默认是否|#默认是否"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认同意不同意"
            Pre1.Uid = "#默认同意不同意|#默认同意不同意"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认启用停用"
            Pre1.Uid = "#默认启用停用|#默认启用停用"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认年份"
            Pre1.Uid = "#默认年份|#默认年份"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认月份"
            Pre1.Uid = "#默认月份|#默认月份"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认日期"
            Pre1.Uid = "#默认日期|#默认日期"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认季度"
            Pre1.Uid = "#默认季度|#默认季度"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认省份"
            Pre1.Uid = "#默认省份|#默认省份"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认在职离职"
            Pre1.Uid = "#默认在职离职|#默认在职离职"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#默认已婚未婚"
            Pre1.Uid = "#默认已婚未婚|#默认已婚未婚"
            Pre1.Tag = "B"
            Prex1.Items.Add(Pre1)
        End If

        ' The "系统函数" group is added in every mode that reaches here. Each header shows a call
        ' template with placeholder arguments, and the first half of its Uid is the matching SQL
        ' function opening, e.g. "SUM(" for 合计( ).
        Prex1 = New C1.WPF.C1TreeViewItem
        Prex1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Prex1.Header = "系统函数"
        Prex1.Uid = "系统函数|系统函数"
        Prex1.Tag = "B"
        TreeLocal.Items.Add(Prex1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "合计( )"
        Pre1.Uid = "SUM(|合计("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "平均( )"
        Pre1.Uid = "AVG(|平均("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "计数( )"
        Pre1.Uid = "COUNT(|计数("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "最大值()"
        Pre1.Uid = "MAX(|最大值("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "最小值()"
        Pre1.Uid = "MIN(|最小值("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        ' The header shows a sample precision of 1, and the Uid's first half is the SQL Round(
        ' opening.
        Pre1.Header = "四舍五入(数值字段,1)"
        Pre1.Uid = "Round(|四舍五入("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "年份()"
        Pre1.Uid = "YEAR(|年份("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "月份()"
        Pre1.Uid = "MONTH(|月份("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "日期()"
        Pre1.Uid = "DAY(|日期("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取年初(1,日期字段)"
        ' The four GETSW items differ only in the leading numeric argument, 1 to 4, which appears
        ' in both Uid halves and in the header text.
        Pre1.Uid = "DBO.GETSW(1|取年初(1"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取年末(2,日期字段)"
        Pre1.Uid = "DBO.GETSW(2|取年末(2"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取月初(3,日期字段)"
        Pre1.Uid = "DBO.GETSW(3|取月初(3"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取月末(4,日期字段)"
        Pre1.Uid = "DBO.GETSW(4|取月末(4"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取格式年份(1,日期字段)"
        ' The three GETDF items likewise differ only in the leading argument, 1 to 3, carried in
        ' both Uid halves.
        Pre1.Uid = "DBO.GETDF(1|取格式年份(1"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取格式年月(2,日期字段)"
        Pre1.Uid = "DBO.GETDF(2|取格式年月(2"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取格式日期(3,日期字段)"
        Pre1.Uid = "DBO.GETDF(3|取格式日期(3"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取季度(Q,日期字段)"
        ' All the DATEPART items share the Uid first half "DATEPART(". The datepart code, such as
        ' Q, WK or HH, appears only in the header template, so the headers are what tell them
        ' apart.
        Pre1.Uid = "DATEPART(|取季度("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取周数(WK,日期字段)"
        Pre1.Uid = "DATEPART(|取周数("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取天数(Y,日期字段)"
        Pre1.Uid = "DATEPART(|取天数("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取星期(W,日期字段)"
        Pre1.Uid = "DATEPART(|取星期("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取小时(HH,日期字段)"
        Pre1.Uid = "DATEPART(|取小时("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取分钟(MI,日期字段)"
        Pre1.Uid = "DATEPART(|取分钟("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取秒(SS,日期字段)"
        Pre1.Uid = "DATEPART(|取秒("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取毫秒(MS,日期字段)"
        Pre1.Uid = "DATEPART(|取毫秒("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "日期加减(d,-1,日期字段)"
        Pre1.Uid = "DateAdd(|日期加减("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "日期间隔(d,开始日期字段,结束日期字段)"
        Pre1.Uid = "Datediff(|日期间隔("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        ' The header carries the full argument template, Varchar(10) with style 23, while the Uid
        ' keeps only the opening "Convert(".
        Pre1.Header = "取日期部分(Varchar(10),日期字段,23)"
        Pre1.Uid = "Convert(|取日期部分("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "字符长度()"
        Pre1.Uid = "LEN(|字符长度("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取文本左边(文本字段,2)"
        Pre1.Uid = "LEFT(|取文本左边("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取文本右边(文本字段,2)"
        Pre1.Uid = "RIGHT(|取文本右边("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "取部分文本(文本字段,开始位置,截取长度)"
        Pre1.Uid = "SUBSTRING(|取部分文本("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "查找文本('需要查找内容',文本字段)"
        Pre1.Uid = "CHARINDEX(|查找文本("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "文本替换(来源字段,被替换内容,替换内容)"
        Pre1.Uid = "Replace(|文本替换("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)


        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "去除文本中左空格()"
        Pre1.Uid = "Ltrim(|去除文本中左空格("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "去除文本中右空格()"
        Pre1.Uid = "Rtrim(|去除文本中右空格("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "数值转字符(数值字段 AS VARCHAR)"
        Pre1.Uid = "CAST(|数值转字符("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "日期转字符(VARCHAR,日期字段,日期格式)"
        ' The three CONVERT items keep the target type inside both Uid halves, e.g.
        ' "CONVERT(VARCHAR|日期转字符(VARCHAR", to tell the conversions apart.
        Pre1.Uid = "CONVERT(VARCHAR|日期转字符(VARCHAR"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "字符转日期型(DATETIME,字符字段,120)"
        Pre1.Uid = "CONVERT(DATETIME|字符转日期型(DATETIME"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "字符转数值型(Decimal(10,2),字符字段)"
        Pre1.Uid = "CONVERT(Decimal|字符转数值型(Decimal"
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "转换拼音码()"
        Pre1.Uid = "dbo.GetPYM(|转换拼音码("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "转为大写字符()"
        Pre1.Uid = "Upper(|转为大写字符("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "转为小写字符()"
        Pre1.Uid = "Lower(|转为小写字符("
        Pre1.Tag = "B"
        Prex1.Items.Add(Pre1)


        ' The "运算函数" group and its items use Tag "Y", which double-click treats like "B": the
        ' header is inserted with a space on each side.
        Prex1 = New C1.WPF.C1TreeViewItem
        Prex1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Prex1.Header = "运算函数"
        Prex1.Uid = "运算函数|运算函数"
        Prex1.Tag = "Y"
        TreeLocal.Items.Add(Prex1)

        ' DISTINCT and GROUP BY are added only outside the restricted modes, while AND, OR, IN,
        ' NOT IN, LIKE and NOT LIKE below appear in every mode reaching here.
        If LX <> "自定义条件" AndAlso LX <> "自定义标签" AndAlso LX <> "字段公式" Then
            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "排除重复"
            ' Spaces around the keyword in both Uid halves keep it apart from the neighbouring
            ' tokens.
            Pre1.Uid = " DISTINCT | 排除重复 "
            Pre1.Tag = "Y"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "分组"
            Pre1.Uid = " GROUP BY | 分组 "
            Pre1.Tag = "Y"
            Prex1.Items.Add(Pre1)
        End If

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "并且"
        Pre1.Uid = " AND | 并且 "
        Pre1.Tag = "Y"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "或者"
        Pre1.Uid = " OR | 或者 "
        Pre1.Tag = "Y"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "不属于()"
        Pre1.Uid = "NOT IN(|不属于("
        Pre1.Tag = "Y"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "属于()"
        Pre1.Uid = "IN(|属于("
        Pre1.Tag = "Y"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "不形如"
        Pre1.Uid = " NOT LIKE| 不形如 "
        Pre1.Tag = "Y"
        Prex1.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = "形如"
        Pre1.Uid = " LIKE| 形如 "
        Pre1.Tag = "Y"
        Prex1.Items.Add(Pre1)

        ' The fill-type group uses Tag "F". Double-click inserts these headers followed by a
        ' single space and no leading space, e.g. "#填报人 ".
        If LX <> "自定义条件" AndAlso LX <> "自定义标签" AndAlso LX <> "字段公式" Then
            Prex1 = New C1.WPF.C1TreeViewItem
            Prex1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Prex1.Header = "填充类型"
            Prex1.Uid = "填充类型|填充类型"
            Prex1.Tag = "F"
            TreeLocal.Items.Add(Prex1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#填报人"
            ' The first Uid half is a column-style token such as CUNAME, padded with spaces; the
            ' second half repeats the header.
            Pre1.Uid = " CUNAME | #填报人 "
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#填报时间"
            Pre1.Uid = " CDATE | #填报时间 "
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)


            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#最后修改人"
            Pre1.Uid = " EUNAME | #最后修改人 "
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "#最后修改时间"
            Pre1.Uid = " EDATE | #最后修改时间"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x填充不锁定"
            ' The x-prefixed items pair a short code such as xFN with the header text in their
            ' Uid.
            Pre1.Uid = "xFN|x填充不锁定"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)


            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x填充并锁定"
            Pre1.Uid = "xFL|x填充并锁定"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)


            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x下拉不锁定"
            Pre1.Uid = "xCN|x下拉不锁定"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x下拉并锁定"
            Pre1.Uid = "xCL|x下拉并锁定"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x按行列匹配"
            Pre1.Uid = "xFP|x按行列匹配"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x自动编号不锁定"
            Pre1.Uid = "xAN|x自动编号不锁定"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x自动编号并锁定"
            Pre1.Uid = "xAL|x自动编号并锁定"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)


            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x构建多选"
            Pre1.Uid = "xMS|x构建多选"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)

            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x构建单选"
            Pre1.Uid = "xSS|x构建单选"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)


            Pre1 = New C1.WPF.C1TreeViewItem
            Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Pre1.Header = "x构建关联"
            Pre1.Uid = "xSL|x构建关联"
            Pre1.Tag = "F"
            Prex1.Items.Add(Pre1)
        End If
    End Sub

    ''' <summary>
    ''' Builds only the "排序类型" group with " ASC " and " DESC " children. The children carry no Tag,
    ''' so Presenter_MouseLeftButtonDown sends them to its fallback branch, which adds one more
    ''' space on each side of the already padded header.
    ''' </summary>
    Private Sub SetOrderList()
        Dim PreA As New C1.WPF.C1TreeViewItem
        PreA.HorizontalAlignment = Windows.HorizontalAlignment.Left
        PreA.Header = "排序类型"
        PreA.Uid = "排序类型"
        PreA.Tag = "B"
        TreeLocal.Items.Add(PreA)

        Dim Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = " ASC "
        PreA.Items.Add(Pre1)

        Pre1 = New C1.WPF.C1TreeViewItem
        Pre1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Pre1.Header = " DESC "
        PreA.Items.Add(Pre1)

    End Sub
    '双击
    Private Sub Presenter_MouseLeftButtonDown(ByVal sender As Object)

        ' Shared by both trees' double-click handlers, which pass the tree itself as sender.
        ' Top-level group nodes have no ParentItem, so double-clicking a heading inserts nothing.
        Dim Tree = CType(sender, C1.WPF.C1TreeView)
        If Tree.SelectedItem Is Nothing Then Return
        If Tree.SelectedItem.ParentItem Is Nothing Then Return
        ' Worked example for a child "B" under "A": Tag "S" gives " [A].[B] " and Tag "L" gives "
        ' 本报表.[A].[B] ". Tags "F" and "H" give "B " with only a trailing space. Any other Tag,
        ' including "B", "Y", "A", an empty string or none, gives " B ". The inserted text
        ' replaces any current selection.
        If Tree.SelectedItem.Tag = "S" Then
            Me.FormulaContent.SelectedText = " [" + Tree.SelectedItem.ParentItem.Header + "].[" + Tree.SelectedItem.Header + "] "
        ElseIf Tree.SelectedItem.Tag = "L" Then
            Me.FormulaContent.SelectedText = " 本报表.[" + Tree.SelectedItem.ParentItem.Header + "].[" + Tree.SelectedItem.Header + "] "
        ElseIf Tree.SelectedItem.Tag = "F" Then
            Me.FormulaContent.SelectedText = Tree.SelectedItem.Header + " "
        ElseIf Tree.SelectedItem.Tag = "H" Then
            Me.FormulaContent.SelectedText = Tree.SelectedItem.Header + " "
        Else
            Me.FormulaContent.SelectedText = " " + Tree.SelectedItem.Header + " "
        End If

        ' Setting SelectedText leaves the new text selected. Collapsing the selection to its end
        ' puts the caret after the insert: a caret at 5 with a 9-character insert ends at 14, so
        ' the next insert follows instead of overwriting it.
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        ' Gives keyboard focus back to the editor after the click moved it to the tree.
        Me.FormulaContent.Focus()
    End Sub

    ''' <summary>
    ''' Copies the whole editor text into the DV column that matches LX. For an LX value not listed
    ''' here nothing is written, but the window still closes. The handler only sets the column value
    ''' on the row.
    ''' </summary>
    Private Sub B_Save_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Save.Click
        If Me.LX = "自定义排序" Then
            Me.DV("CUSTOMORDERBY") = Me.FormulaContent.Text
        ElseIf Me.LX = "自定义标签" Then
            Me.DV("CUSTOMTAG") = Me.FormulaContent.Text
        ElseIf Me.LX = "自定义条件" Then
            Me.DV("CUSTOMWHERE") = Me.FormulaContent.Text
        ElseIf Me.LX = "字段公式" Then
            Me.DV("FIELDFORMULA") = Me.FormulaContent.Text
        ElseIf Me.LX = "文件后缀" Then
            Me.DV("FPSUFFIX") = Me.FormulaContent.Text
        ElseIf Me.LX = "字段提示" Then
            Me.DV("REQUIREDMSG") = Me.FormulaContent.Text
        ElseIf Me.LX = "提取来源字段" Then
            Me.DV("SOURCEFIELD") = Me.FormulaContent.Text
        End If

        ' Closing happens after the write, so the row already holds the new text when the window
        ' goes away.
        Me.W.Close()
    End Sub

    ''' <summary>
    ''' Closes without writing to DV, so the edits are discarded.
    ''' </summary>
    Private Sub B_Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Close.Click
        Me.W.Close()
    End Sub

    ''' <summary>
    ''' Empties only the editor; DV keeps its old value unless Save is pressed afterwards.
    ''' </summary>
    Private Sub B_Clear_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Clear.Click
        Me.FormulaContent.Text = ""
    End Sub

    ''' <summary>
    ''' B_01 to B_17 each insert one fixed operator or symbol using the same three steps: replace
    ''' the selection, move the caret past the insert, refocus. Most are padded with spaces so the
    ''' tokens stay separate.
    ''' </summary>
    Private Sub B_01_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_01.Click
        Me.FormulaContent.SelectedText = " + "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_02_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_02.Click
        Me.FormulaContent.SelectedText = " - "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_03_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_03.Click
        Me.FormulaContent.SelectedText = " * "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_04_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_04.Click
        Me.FormulaContent.SelectedText = " / "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_05_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_05.Click
        Me.FormulaContent.SelectedText = " = "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_06_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_06.Click
        Me.FormulaContent.SelectedText = " > "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_07_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_07.Click
        Me.FormulaContent.SelectedText = " >= "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_08_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_08.Click
        Me.FormulaContent.SelectedText = " < "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_09_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_09.Click
        Me.FormulaContent.SelectedText = " <= "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_10_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_10.Click
        Me.FormulaContent.SelectedText = " <> "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_11_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_11.Click
        ' Inserts an empty pair of single quotes as a string literal placeholder between spaces.
        Me.FormulaContent.SelectedText = " '' "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_12_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_12.Click
        Me.FormulaContent.SelectedText = " , "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_13_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_13.Click
        Me.FormulaContent.SelectedText = " ( "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_14_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_14.Click
        Me.FormulaContent.SelectedText = " ) "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_15_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_15.Click
        ' Inserts an empty pair of parentheses, useful before IN or NOT IN, which end with an
        ' opening parenthesis of their own.
        Me.FormulaContent.SelectedText = " () "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_16_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_16.Click
        ' Inserted bare, with no padding, so it joins directly onto the text on either side.
        Me.FormulaContent.SelectedText = "@"
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_17_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_17.Click
        ' Inserted bare like "@"; it is the same character the Uid values use as a separator.
        Me.FormulaContent.SelectedText = "|"
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub


    ''' <summary>
    ''' Inserts a CASE WHEN template whose bracketed placeholders and quoted result texts stay as
    ''' literal text until the user edits them.
    ''' </summary>
    Private Sub B_18_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_18.Click
        Me.FormulaContent.SelectedText = " CASE WHEN [条件] THEN '满足结果' ELSE '不满足结果' END "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    ''' <summary>
    ''' Visible only in "字段公式" mode. The template yields '锁定' when the bracketed condition holds and
    ''' REPORTLOCK is NULL, or when REPORTLOCK equals '1'; otherwise it yields an empty string.
    ''' </summary>
    Private Sub B_96_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_96.Click
        Me.FormulaContent.SelectedText = " CASE WHEN (( [条件字段] = [条件值] ) AND REPORTLOCK IS NULL) OR (REPORTLOCK = '1') THEN '锁定' ELSE '' END "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    ''' <summary>
    ''' Inserts a parenthesised subquery template selecting a placeholder field from a placeholder
    ''' table.
    ''' </summary>
    Private Sub B_97_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_97.Click
        Me.FormulaContent.SelectedText = " (SELECT [来源字段] FROM [来源表]) "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    ''' <summary>
    ''' STR returns a right-justified, space-padded string, so STR(12) is '        12'. LTRIM strips
    ''' the padding to '12' before the year and month are joined with the '年' and '月' literals.
    ''' </summary>
    Private Sub B_98_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_98.Click
        Me.FormulaContent.SelectedText = " LTRIM(STR(YEAR([日期字段])))+'年'+LTRIM(STR(MONTH([日期字段])))+'月' "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    Private Sub B_99_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_99.Click
        ' Inserts the header-style function name 转换拼音码, the same name the system function group
        ' pairs with dbo.GetPYM in its Uid.
        Me.FormulaContent.SelectedText = " 转换拼音码([被转换字段名]) "
        Me.FormulaContent.Select(Me.FormulaContent.SelectionStart + Me.FormulaContent.SelectionLength, 0)
        Me.FormulaContent.Focus()
    End Sub

    ''' <summary>
    ''' Acts only when a node is selected; the event is not marked handled, so it keeps bubbling
    ''' after the insert.
    ''' </summary>
    Private Sub TreeLocal_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles TreeLocal.MouseDoubleClick
        If TreeLocal.SelectedItem IsNot Nothing Then
            Presenter_MouseLeftButtonDown(sender)
        End If
    End Sub

    ''' <summary>
    ''' Marks the event handled before inserting, so parent elements do not react to this
    ''' double-click as well.
    ''' </summary>
    Private Sub TreeSource_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles TreeSource.MouseDoubleClick
        If TreeSource.SelectedItem IsNot Nothing Then
            e.Handled = True
            Presenter_MouseLeftButtonDown(sender)
        End If

    End Sub

End Class
