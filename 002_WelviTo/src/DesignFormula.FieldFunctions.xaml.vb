' Builds the function choices shown under one field node of a formula designer tree. Given the
' field's tree item and a type code, it appends child items, one per function that can be applied
' to that field. Each child shows the function name wrapped around the field's display header,
' while its Uid wraps the same name around the second pipe-separated part of the parent's Uid,
' sometimes with default arguments filled in. Codes 1 and 2 share one set of functions, 3 gets
' date functions, 0 gets text functions, and any other code adds nothing.
Imports SpreadsheetGear
Imports Norritia.WPF.Flow
Imports Newtonsoft.Json
Imports SpreadsheetGear.Drawing
Imports System.Windows
Imports C1.WPF.DataGrid.Filters
Imports System.Data.Wpf
Imports Newtonsoft.Json.Linq
Imports C1.WPF.DataGrid
Imports C1.WPF.Extended
Imports C1.WPF.Flyout
Imports C1.WPF.Toolbar
Imports C1.WPF
Imports System.Windows.Ink
Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' LBI.Uid must contain at least one "|", or reading temstr(1) throws an index error. Children
    ''' are appended without clearing existing items, so calling this twice on the same node lists
    ''' every function twice. Header is converted from the item's Header object to a string when it
    ''' is read.
    ''' </summary>
    Private Sub FieldFunction(LBI As C1.WPF.C1TreeViewItem, FT As Integer)
        Dim temp As C1.WPF.C1TreeViewItem
        Dim temstr() As String
        Dim Header As String = LBI.Header
        ' Only index 1 is used, so anything after a second pipe is ignored. For example, a Uid of
        ' "T|Amount" with header "金额" gives a first child with Header "合计(金额)" and Uid
        ' "合计(Amount)".
        temstr = Split(LBI.Uid, "|")
        ' Codes 1 and 2 produce identical children.
        If FT = 1 Or FT = 2 Then
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "合计(" & Header & ")"
            temp.Uid = "合计(" & temstr(1) & ")"
            ' Every child gets the same Tag "H", which marks it as a generated function entry. The
            ' field nodes themselves are left unchanged.
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "平均(" & Header & ")"
            temp.Uid = "平均(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "计数(" & Header & ")"
            temp.Uid = "计数(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "最大值(" & Header & ")"
            temp.Uid = "最大值(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "最小值(" & Header & ")"
            temp.Uid = "最小值(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)
        ElseIf FT = 3 Then
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "年份(" & Header & ")"
            temp.Uid = "年份(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "月份(" & Header & ")"
            temp.Uid = "月份(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "日期(" & Header & ")"
            temp.Uid = "日期(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            ' These four boundary items put a mode number (1 to 4) before the field in the Uid,
            ' but the Header shows only the field name.
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取年初(" & Header & ")"
            temp.Uid = "取年初(1," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取年末(" & Header & ")"
            temp.Uid = "取年末(2," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取月初(" & Header & ")"
            temp.Uid = "取月初(3," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取月末(" & Header & ")"
            temp.Uid = "取月末(4," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            ' From here to the milliseconds item, the Uid's first argument is a short letter code
            ' that differs per item (Q, WK, Y, W, HH, MI, SS, MS), followed by the field.
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取季度(" & Header & ")"
            temp.Uid = "取季度(Q," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取周数(" & Header & ")"
            temp.Uid = "取周数(WK," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取天数(" & Header & ")"
            temp.Uid = "取天数(Y," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取星期(" & Header & ")"
            temp.Uid = "取星期(W," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取小时(" & Header & ")"
            temp.Uid = "取小时(HH," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取分钟(" & Header & ")"
            temp.Uid = "取分钟(MI," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取秒(" & Header & ")"
            temp.Uid = "取秒(SS," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取毫秒(" & Header & ")"
            temp.Uid = "取毫秒(MS," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            ' The Uid has two default leading arguments, d and -1, placed before the field.
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "日期加减(" & Header & ")"
            temp.Uid = "日期加减(d,-1," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            ' The field sits between a Varchar(100) first argument and a trailing 23. The Header
            ' hides both of these.
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取日期部分(" & Header & ")"
            temp.Uid = "取日期部分(Varchar(100)," & temstr(1) & ",23)"
            temp.Tag = "H"
            LBI.Items.Add(temp)
        ElseIf FT = 0 Then
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "转换拼音码(" & Header & ")"
            temp.Uid = "转换拼音码(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "字符长度(" & Header & ")"
            temp.Uid = "字符长度( " & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            ' The left and right text items both default to a trailing argument of 2. The
            ' substring item below defaults to 1,1.
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取文本左边(" & Header & ")"
            temp.Uid = "取文本左边(" & temstr(1) & ",2)"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取文本右边(" & Header & ")"
            temp.Uid = "取文本右边(" & temstr(1) & ",2)"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "取部分文本(" & Header & ")"
            temp.Uid = "取部分文本(" & temstr(1) & ",1,1)"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "查找文本(" & Header & ")"
            ' A quoted placeholder search text comes before the field in the Uid.
            temp.Uid = "查找文本('需要查找内容'," & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)

            ' This count item matches the one added for codes 1 and 2, with the same Header and
            ' Uid format.
            temp = New C1.WPF.C1TreeViewItem
            temp.Header = "计数(" & Header & ")"
            temp.Uid = "计数(" & temstr(1) & ")"
            temp.Tag = "H"
            LBI.Items.Add(temp)
        End If
    End Sub
End Class
