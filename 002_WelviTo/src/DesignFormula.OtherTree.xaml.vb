' Builds the fixed picker tree that the formula designer shows next to its other field lists,
' filling the TreeOther control with six top-level groups in a set order. The order is auto-number
' names read from SYS_AUTOID, then system variables, drop-down variables, system functions,
' operators and fill types. Only the auto-number group touches the database, through the shared
' CmdB command object; every other node is built from literals in code. Each node carries a Header
' for display, a Uid holding two texts joined by a pipe, and a one-letter Tag that groups the
' nodes (A, B, Y or F).
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports System.Windows

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

#Region " 成员定义 "
    ''' <summary>
    ''' Appends to TreeOther without clearing it first, so calling this a second time on the same
    ''' control adds a second copy of all six groups. ItmZ is reused for each group header and ItmXz
    ''' for each leaf; each node is added before the variable is pointed at a new one, so the same
    ''' variable can be reused.
    ''' </summary>
    Private Sub SetOtherList()
        Dim ItmZ, ItmX, ItmXz As C1TreeViewItem
        'IDTEXT编号
        ItmZ = New C1TreeViewItem()
        Dim ItmXz2 As New C1TreeViewItem()

        ' This group's Uid is the bare name with no pipe separator, unlike the header of every
        ' later group, so splitting it on the pipe yields a single part.
        ItmZ.Header = "自动编号"
        ItmZ.Uid = "自动编号"
        ItmZ.Tag = "B"
        ' Only this first group header is given an explicit left alignment; the later headers keep
        ' the control's default.
        ItmZ.HorizontalAlignment = Windows.HorizontalAlignment.Left
        TreeOther.Items.Add(ItmZ)
        ' CmdB is a shared command object; ClearCmdB runs before the text, execute type and
        ' command type are set here, and those three must all be set before Execute.
        ClearCmdB()
        ' ORDER BY SEQ fixes the order of the child nodes, so the tree lists names in the table's
        ' sequence and not in insertion or alphabetical order.
        CmdB.CommandText = "SELECT NAME FROM SYS_AUTOID ORDER BY SEQ"
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        Dim RetInstr As DbCommandExecuteResult = CmdB.Execute
        ' An error message from Execute skips the loop, so the group header stays in the tree with
        ' no children and the method carries on building the remaining groups.
        If RetInstr.ErrMsg = "" Then
            ' The loop counts from 1 while rows are indexed from 0, hence the i - 1; with three
            ' rows, i runs 1 to 3 and reads rows 0, 1 and 2, and with no rows the body never runs.
            For i As Integer = 1 To RetInstr.ReaderResult.Rows.Count
                ItmXz2 = New C1TreeViewItem()
                ' The name is wrapped in single quotes, so a stored name ABC displays as 'ABC',
                ' ready to sit in a formula as a quoted text literal.
                ItmXz2.Header = "'" & RetInstr.ReaderResult.Rows(i - 1)("NAME").ToString() & "'"
                ' Both halves of the Uid are the same quoted name, giving 'ABC'|'ABC' for a name
                ' ABC, because an auto-number name has no separate display form.
                ItmXz2.Uid = "'" & RetInstr.ReaderResult.Rows(i - 1)("NAME").ToString() & "'" & "|" & "'" & RetInstr.ReaderResult.Rows(i - 1)("NAME").ToString() & "'"
                '标示为可用选中
                ItmXz2.Tag = "A"
                ItmZ.Items.Add(ItmXz2)
            Next
            ' The result table is dropped once the child nodes are built; the nodes keep only the
            ' strings copied out of it.
            RetInstr.ReaderResult = Nothing
        Else
            ' The caption joins the MsgT3 prefix with the code E4021, which ties this message to
            ' the auto-number query.
            C1MessageBox.Show(RetInstr.ErrMsg, MsgT3 & "E4021")
        End If

        '当前用户信息
        ItmZ = New C1TreeViewItem()
        ItmZ.Header = "系统变量"
        ' For variable nodes the two halves of the Uid are identical, so the text before and after
        ' the pipe never differ in this group or in the drop-down group.
        ItmZ.Uid = "系统变量|系统变量"
        ItmZ.Tag = "B"
        TreeOther.Items.Add(ItmZ)
        ' The system variables all start with # and use tag B, the same tag as the function nodes,
        ' so the tag alone does not tell a variable from a function.
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前日期"
        ItmXz.Uid = "#当前日期|#当前日期"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前日期时间"
        ItmXz.Uid = "#当前日期时间|#当前日期时间"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#本年天数"
        ItmXz.Uid = "#本年天数|#本年天数"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#本月天数"
        ItmXz.Uid = "#本月天数|#本月天数"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户ID"
        ItmXz.Uid = "#当前用户ID|#当前用户ID"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户姓名"
        ItmXz.Uid = "#当前用户姓名|#当前用户姓名"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户账户"
        ItmXz.Uid = "#当前用户账户|#当前用户账户"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户部门"
        ItmXz.Uid = "#当前用户部门|#当前用户部门"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户部门ID"
        ItmXz.Uid = "#当前用户部门ID|#当前用户部门ID"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户上级部门ID"
        ItmXz.Uid = "#当前用户上级部门ID|#当前用户上级部门ID"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户手机"
        ItmXz.Uid = "#当前用户手机|#当前用户手机"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户邮件"
        ItmXz.Uid = "#当前用户邮件|#当前用户邮件"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义字符1"
        ItmXz.Uid = "#当前用户自定义字符1|#当前用户自定义字符1"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义字符2"
        ItmXz.Uid = "#当前用户自定义字符2|#当前用户自定义字符2"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz2 = New C1TreeViewItem()
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义字符3"
        ItmXz.Uid = "#当前用户自定义字符3|#当前用户自定义字符3"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz2 = New C1TreeViewItem()
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义字符4"
        ItmXz.Uid = "#当前用户自定义字符4|#当前用户自定义字符4"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz2 = New C1TreeViewItem()
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义字符5"
        ItmXz.Uid = "#当前用户自定义字符5|#当前用户自定义字符5"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义数值1"
        ItmXz.Uid = "#当前用户自定义数值1|#当前用户自定义数值1"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义数值2"
        ItmXz.Uid = "#当前用户自定义数值2|#当前用户自定义数值2"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义日期1"
        ItmXz.Uid = "#当前用户自定义日期1|#当前用户自定义日期1"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前用户自定义日期2"
        ItmXz.Uid = "#当前用户自定义日期2|#当前用户自定义日期2"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)

        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前部门自定义字符1"
        ItmXz.Uid = "#当前部门自定义字符1|#当前部门自定义字符1"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前部门自定义字符2"
        ItmXz.Uid = "#当前部门自定义字符2|#当前部门自定义字符2"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前部门自定义字符3"
        ItmXz.Uid = "#当前部门自定义字符3|#当前部门自定义字符3"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#唯一编号"
        ItmXz.Uid = "#唯一编号|#唯一编号"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#唯一GUID"
        ItmXz.Uid = "#唯一GUID|#唯一GUID"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前节点编号"
        ItmXz.Uid = "#当前节点编号|#当前节点编号"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前报表状态"
        ItmXz.Uid = "#当前报表状态|#当前报表状态"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前模板编号"
        ItmXz.Uid = "#当前模板编号|#当前模板编号"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#当前模板名称"
        ItmXz.Uid = "#当前模板名称|#当前模板名称"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#删除报表ID"
        ItmXz.Uid = "#删除报表ID|#删除报表ID"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        '传递参数
        If VerID = 3 Then
            ItmXz = New C1TreeViewItem()
            ItmXz.Header = "#传递ID"
            ItmXz.Uid = "#传递ID|#传递ID"
            '标示为可用选中
            ItmXz.Tag = "B"
            ItmZ.Items.Add(ItmXz)
            ItmXz = New C1TreeViewItem()
            ItmXz.Header = "#当前用户组"
            ItmXz.Uid = "#当前用户组|#当前用户组"
            '标示为可用选中
            ItmXz.Tag = "B"
            ItmZ.Items.Add(ItmXz)
            ItmXz = New C1TreeViewItem()
            ItmXz.Header = "#微信唯一号"
            ItmXz.Uid = "#微信唯一号|#微信唯一号"
            '标示为可用选中
            ItmXz.Tag = "B"
            ItmZ.Items.Add(ItmXz)
        End If

        ' Drop-down variables follow the same pattern as system variables: # prefix, identical
        ' halves and tag B.
        ItmZ = New C1TreeViewItem()
        ItmZ.Header = "下拉变量"
        ItmZ.Uid = "下拉变量|下拉变量"
        ItmZ.Tag = "B"
        TreeOther.Items.Add(ItmZ)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认性别"
        ItmXz.Uid = "#默认性别|#默认性别"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认是否"
        ItmXz.Uid = "#默认是否|#默认是否"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认同意不同意"
        ItmXz.Uid = "#默认同意不同意|#默认同意不同意"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认启用停用"
        ItmXz.Uid = "#默认启用停用|#默认启用停用"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认年份"
        ItmXz.Uid = "#默认年份|#默认年份"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认月份"
        ItmXz.Uid = "#默认月份|#默认月份"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认日期"
        ItmXz.Uid = "#默认日期|#默认日期"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认季度"
        ItmXz.Uid = "#默认季度|#默认季度"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认省份"
        ItmXz.Uid = "#默认省份|#默认省份"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认在职离职"
        ItmXz.Uid = "#默认在职离职|#默认在职离职"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#默认已婚未婚"
        ItmXz.Uid = "#默认已婚未婚|#默认已婚未婚"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)


        ' In the function group the Uid halves differ: the left half is the SQL text and the right
        ' half the Chinese label, and both end at the opening parenthesis, so the closing
        ' parenthesis and arguments are left out of both.
        ItmZ = New C1TreeViewItem()
        ItmZ.Header = "系统函数"
        ItmZ.Uid = "系统函数|系统函数"
        ItmZ.Tag = "B"
        TreeOther.Items.Add(ItmZ)
        ItmXz = New C1TreeViewItem()
        ' The Header shows the Chinese name with empty brackets, while the Uid pairs SUM( with
        ' 合计(; the header text itself appears in neither half.
        ItmXz.Header = "合计( )"
        ItmXz.Uid = "SUM(|合计("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "平均( )"
        ItmXz.Uid = "AVG(|平均("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "计数( )"
        ItmXz.Uid = "COUNT(|计数("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "最大值()"
        ItmXz.Uid = "MAX(|最大值("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "最小值()"
        ItmXz.Uid = "MIN(|最小值("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ' The header's second argument, 1, is only an example in the label; the Uid stops at
        ' Round( and carries no digits count.
        ItmXz.Header = "四舍五入(数值字段,1)"
        ItmXz.Uid = "Round(|四舍五入("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        '时间-------------
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "年份()"
        ItmXz.Uid = "YEAR(|年份("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "月份()"
        ItmXz.Uid = "MONTH(|月份("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "日期()"
        ItmXz.Uid = "DAY(|日期("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ' The selector number, 1 to 4, is placed in both halves of the Uid after the parenthesis,
        ' so each of the four entries keeps its own mode, and the header shows that the date field
        ' comes next.
        ItmXz.Header = "取年初(1,日期字段)"
        ItmXz.Uid = "DBO.GETSW(1|取年初(1"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取年末(2,日期字段)"
        ItmXz.Uid = "DBO.GETSW(2|取年末(2"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取月初(3,日期字段)"
        ItmXz.Uid = "DBO.GETSW(3|取月初(3"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取月末(4,日期字段)"
        ItmXz.Uid = "DBO.GETSW(4|取月末(4"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ' Same form as the entries above: the numbers 1, 2 and 3 are fixed inside both halves of
        ' the Uid, so the user adds only the date field.
        ItmXz.Header = "取格式年份(1,日期字段)"
        ItmXz.Uid = "DBO.GETDF(1|取格式年份(1"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取格式年月(2,日期字段)"
        ItmXz.Uid = "DBO.GETDF(2|取格式年月(2"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取格式日期(3,日期字段)"
        ItmXz.Uid = "DBO.GETDF(3|取格式日期(3"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ' The DATEPART entries all have the same left half, DATEPART(, and only the right half and
        ' the header differ; the date part code (Q, WK, Y, W, HH, MI, SS, MS) shows only in the
        ' header, so code that keeps just the left half cannot tell these entries apart.
        ItmXz.Header = "取季度(Q,日期字段)"
        ItmXz.Uid = "DATEPART(|取季度("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取周数(WK,日期字段)"
        ItmXz.Uid = "DATEPART(|取周数("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取天数(Y,日期字段)"
        ItmXz.Uid = "DATEPART(|取天数("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取星期(W,日期字段)"
        ItmXz.Uid = "DATEPART(|取星期("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取小时(HH,日期字段)"
        ItmXz.Uid = "DATEPART(|取小时("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取分钟(MI,日期字段)"
        ItmXz.Uid = "DATEPART(|取分钟("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()

        ItmXz.Header = "取秒(SS,日期字段)"
        ItmXz.Uid = "DATEPART(|取秒("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取毫秒(MS,日期字段)"
        ItmXz.Uid = "DATEPART(|取毫秒("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ' DateAdd and Datediff keep the interval code and argument order only in the header text;
        ' the Uid ends at the parenthesis like the other functions.
        ItmXz.Header = "日期加减(d,-1,日期字段)"
        ItmXz.Uid = "DateAdd(|日期加减("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "日期间隔(d,开始日期字段,结束日期字段)"
        ItmXz.Uid = "Datediff(|日期间隔("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)

        '字符串相关---------------------------------------------------------------

        ItmXz = New C1TreeViewItem()
        ' This Convert entry and the three CONVERT entries below differ in how much of the call is
        ' in the Uid: this one stops at the parenthesis, while the later ones put the first
        ' argument in both halves.
        ItmXz.Header = "取日期部分(Varchar(10),日期字段,23)"
        ItmXz.Uid = "Convert(|取日期部分("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)

        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "字符长度()"
        ItmXz.Uid = "LEN(|字符长度("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取文本左边(文本字段,2)"
        ItmXz.Uid = "LEFT(|取文本左边("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取文本右边(文本字段,2)"
        ItmXz.Uid = "RIGHT(|取文本右边("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "取部分文本(文本字段,开始位置,截取长度)"
        ItmXz.Uid = "SUBSTRING(|取部分文本("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)

        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "查找文本('需要查找内容',文本字段)"
        ItmXz.Uid = "CHARINDEX(|查找文本("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)

        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "文本替换(来源字段,被替换内容,替换内容)"
        ItmXz.Uid = "Replace(|文本替换("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)

        '---------------------------------------------------------
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "去除文本中左空格()"
        ItmXz.Uid = "Ltrim(|去除文本中左空格("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "去除文本中右空格()"
        ItmXz.Uid = "Rtrim(|去除文本中右空格("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ' The header shows CAST's AS VARCHAR form as a hint; only CAST( and its label are stored
        ' in the Uid.
        ItmXz.Header = "数值转字符(数值字段 AS VARCHAR)"
        ItmXz.Uid = "CAST(|数值转字符("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)

        ItmXz = New C1TreeViewItem()
        ' Here the target type VARCHAR is included in both halves, so the label side 日期转字符(VARCHAR
        ' keeps the type in step with the SQL side.
        ItmXz.Header = "日期转字符(VARCHAR,日期字段,日期格式)"
        ItmXz.Uid = "CONVERT(VARCHAR|日期转字符(VARCHAR"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "字符转日期型(DATETIME,字符字段,120)"
        ItmXz.Uid = "CONVERT(DATETIME|字符转日期型(DATETIME"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "字符转数值型(Decimal(10,2),字符字段)"
        ItmXz.Uid = "CONVERT(Decimal|字符转数值型(Decimal"
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ' The left half calls the database function dbo.GetPYM, so this entry assumes that
        ' function exists in the connected database.
        ItmXz.Header = "转换拼音码()"
        ItmXz.Uid = "dbo.GetPYM(|转换拼音码("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "转为大写字符()"
        ItmXz.Uid = "Upper(|转为大写字符("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "转为小写字符()"
        ItmXz.Uid = "Lower(|转为小写字符("
        '标示为可用选中
        ItmXz.Tag = "B"
        ItmZ.Items.Add(ItmXz)


        '运算类
        ItmZ = New C1TreeViewItem()
        ' The operators group uses tag Y on the header and on every child, unlike the B used by
        ' the variable and function groups, and its children carry no selectable-marker comment.
        ItmZ.Header = "运算函数"
        ItmZ.Uid = "运算函数|运算函数"
        ItmZ.Tag = "Y"
        TreeOther.Items.Add(ItmZ)

        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "排除重复"
        ' Operator Uids keep spaces around the keyword on both sides of the pipe, as in " AND | 并且
        ' ", so the stored text has spaces on each side of the word.
        ItmXz.Uid = " DISTINCT | 排除重复 "
        ItmXz.Tag = "Y"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "分组"
        ItmXz.Uid = " GROUP BY | 分组 "
        ItmXz.Tag = "Y"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "并且"
        ItmXz.Uid = " AND | 并且 "
        ItmXz.Tag = "Y"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "或者"
        ItmXz.Uid = " OR | 或者 "
        ItmXz.Tag = "Y"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "不属于()"
        ' IN and NOT IN are stored with their opening parenthesis and no spaces, like the
        ' functions, unlike the padded keyword operators above.
        ItmXz.Uid = "NOT IN(|不属于("
        ItmXz.Tag = "Y"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "属于()"
        ItmXz.Uid = "IN(|属于("
        ItmXz.Tag = "Y"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "不形如"
        ' LIKE and NOT LIKE have a leading space on the left half but no trailing one, while the
        ' right half is padded on both sides.
        ItmXz.Uid = " NOT LIKE| 不形如 "
        ItmXz.Tag = "Y"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "形如"
        ItmXz.Uid = " LIKE| 形如 "
        ItmXz.Tag = "Y"
        ItmZ.Items.Add(ItmXz)
        '填充类
        ItmZ = New C1TreeViewItem()
        ' The fill-type group and all its children use tag F, the sixth and last group added to
        ' TreeOther.
        ItmZ.Header = "填充类型"
        ItmZ.Uid = "填充类型|填充类型"
        ItmZ.Tag = "F"
        TreeOther.Items.Add(ItmZ)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#填报人"
        ' The first four fill entries pair a column name such as CUNAME, padded with spaces, with
        ' a #-prefixed Chinese label.
        ItmXz.Uid = " CUNAME | #填报人 "
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#填报时间"
        ItmXz.Uid = " CDATE | #填报时间 "
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#最后修改人"
        ItmXz.Uid = " EUNAME | #最后修改人 "
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "#最后修改时间"
        ' This right half has no trailing space, unlike the three entries before it, so its stored
        ' label is one character shorter than the padded pattern.
        ItmXz.Uid = " EDATE | #最后修改时间"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        '-------------------------
        ItmXz = New C1TreeViewItem()
        ' The remaining fill entries pair a short code starting with x with a label that also
        ' starts with x; the code on the left of the pipe is the only thing that sets them apart
        ' apart from the label.
        ItmXz.Header = "x填充不锁定"
        ItmXz.Uid = "xFN|x填充不锁定"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "x填充并锁定"
        ItmXz.Uid = "xFL|x填充并锁定"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "x下拉不锁定"
        ItmXz.Uid = "xCN|x下拉不锁定"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "x下拉并锁定"
        ItmXz.Uid = "xCL|x下拉并锁定"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "x按行列匹配"
        ItmXz.Uid = "xFP|x按行列匹配"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "x自动编号不锁定"
        ItmXz.Uid = "xAN|x自动编号不锁定"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "x自动编号并锁定"
        ItmXz.Uid = "xAL|x自动编号并锁定"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ' The three build entries below close the group; they use the same code-and-label Uid form
        ' and tag F as the other x entries.
        ItmXz.Header = "x构建多选"
        ItmXz.Uid = "xMS|x构建多选"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "x构建单选"
        ItmXz.Uid = "xSS|x构建单选"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
        ItmXz = New C1TreeViewItem()
        ItmXz.Header = "x构建关联"
        ItmXz.Uid = "xSL|x构建关联"
        ItmXz.Tag = "F"
        ItmZ.Items.Add(ItmXz)
    End Sub
#End Region

End Class
