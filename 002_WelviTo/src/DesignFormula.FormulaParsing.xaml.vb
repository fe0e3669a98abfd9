' Rewrites the formula text in the control's boxes between display names and internal ids, in
' either direction, using three trees as lookup tables. For each top-level tree item, the Uid
' minus "BBB." gives a table id, and the Header in square brackets gives the table name. Each
' child Uid, split on "|", gives an id and a name. With Type True names become ids, and with False
' ids become names. The rewrite covers FormulaContent, VC, FormulaWhere and the SOURCE and
' FILLFIELD cells of F's rows, chosen by which FormulaType boxes are checked. The TreeTable,
' TreeLocal and TreeOther passes run in that order on the same text, so each pass works on the
' output of the one before.
Imports C1.WPF
Imports System.Data.SQLite.SQLiteConnection
Imports System.Data.SQLite.SQLiteCommand
Imports System.Data.SQLite.SQLiteDataReader
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports SpreadsheetGear

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    '算式解释
    Private Sub AnalyticalFormula(ByVal Type As Boolean)
        ' Holds one child entry split on "|": index 0 is the value written when Type is True and
        ' index 1 the value it replaces. A Uid without "|" has no index 1, so any branch that
        ' reads it throws IndexOutOfRangeException.
        Dim ZDYWS_ZBID() As String
        ' gssjid and gssjbid belong to the current top-level item and are reused for the
        ' table-level swap once all of that item's children are done.
        Dim gssjid, gssjbid As String
        ' Loops count from 1 and index with ii - 1; a tree with no items skips its whole pass.
        For ii = 1 To TreeTable.Items.Count
            ' Example: Uid "BBB.T01" gives "T01". Replace strips every "BBB." in the Uid, not only
            ' a leading one.
            gssjid = Replace(TreeTable.Items(ii - 1).Uid, "BBB.", "") '列表本表数据id
            ' Example: Header "利润表" gives "[利润表]", the bracketed form the table swap searches for
            ' in the text.
            gssjbid = "[" + TreeTable.Items(ii - 1).Header + "]" '列表本表数据表id
            For jj = 1 To TreeTable.Items(ii - 1).Items.Count
                ' Example: child Uid "A1|营业收入" gives ZDYWS_ZBID(0) = "A1" and ZDYWS_ZBID(1) =
                ' "营业收入". With Type True, "营业收入+1" becomes "A1+1"; with False, "A1+1" goes back to
                ' "营业收入+1".
                ZDYWS_ZBID = Split(TreeTable.Items(ii - 1).Items(jj - 1).Uid, "|") '列表指标id
                '替换计算指标
                If Type = True Then
                    ' The type checks below are separate Ifs, not ElseIf, so every checked box
                    ' applies its own rewrite. With FormulaType5 checked, this block and the
                    ' FormulaType5 block further down both run. Each Replace is skipped when its
                    ' text is empty.
                    If FormulaType1.IsChecked = True Or FormulaType5.IsChecked = True Then '公式类型为引用公式类型
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType2.IsChecked = True Then '公式类型为现金流量表补充公式对
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType3.IsChecked = True Then '公式类型为财务报表项目注释公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType4.IsChecked = True Then '公式类型为分析过程
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    ' Within the TreeTable pass, 本报表.[ becomes 本报表.{ so that 本报表.[Name] no longer
                    ' contains the bracketed table name the table swap after the child loop looks
                    ' for. The marker is turned back once this pass ends. Because it sits in the
                    ' inner loop, it is only set when TreeTable has at least one child.
                    If FormulaType6.IsChecked = True Then '公式类型为变更公式
                        If FormulaWhere.Text <> "" Then
                            FormulaWhere.Text = Replace(FormulaWhere.Text, "本报表.[", "本报表.{")
                        End If
                    End If
                    If FormulaType5.IsChecked = True Then '公式类型为直接赋值
                        ' Rewrites the SOURCE cell of each row of F; in this pass and direction
                        ' FILLFIELD is left as it is.
                        For x As Integer = 1 To F.Rows.Count

                            F.Rows(x - 1)("SOURCE") = Replace(F.Rows(x - 1)("SOURCE"), ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        Next
                    End If
                    If FormulaType8.IsChecked = True Then '公式类型为风险分析数据提取公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    ' FormulaWhere is rewritten for every entry, whichever formula type is
                    ' checked.
                    If FormulaWhere.Text <> "" Then
                        FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                    End If
                Else
                    ' Mirror of the branch above: ids from index 0 become names from index 1.
                    ' Replacements run in tree order, so if one entry's id is part of another
                    ' entry's text, the earlier entry also rewrites part of the later one's
                    ' occurrences.
                    If FormulaType1.IsChecked = True Or FormulaType5.IsChecked = True Then '公式类型为引用公式类型
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType2.IsChecked = True Then '公式类型为现金流量表补充公式对
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType3.IsChecked = True Then '公式类型为财务报表项目注释公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType4.IsChecked = True Then '公式类型为分析过程
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    ' In this direction both SOURCE and FILLFIELD are turned back to names.
                    If FormulaType5.IsChecked = True Then '公式类型为直接赋值
                        For x As Integer = 1 To F.Rows.Count

                            F.Rows(x - 1)("SOURCE") = Replace(F.Rows(x - 1)("SOURCE"), ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                            F.Rows(x - 1)("FILLFIELD") = Replace(F.Rows(x - 1)("FILLFIELD"), ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        Next
                    End If
                    If FormulaType8.IsChecked = True Then '公式类型为风险分析数据提取公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaWhere.Text <> "" Then
                        FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                    End If
                End If
            Next
            ' The table-level swap runs after all children of the item, and only when
            ' FormulaContent is not empty. FormulaWhere's swap is nested inside, so an empty
            ' FormulaContent leaves FormulaWhere's table names unchanged.
            If FormulaContent.Text <> "" Then
                If Type = True Then
                    ' Example: with gssjbid "[利润表]" and gssjid "T01", "[利润表].X" becomes "T01.X".
                    ' It runs after the child swaps, so entry names are replaced before table
                    ' names.
                    FormulaContent.Text = Replace(FormulaContent.Text, gssjbid & "", gssjid & "") '换回当前表ID为id，但是不包含a3.id这一类的语句
                    FormulaContent.Text = Replace(FormulaContent.Text, " " & gssjbid & ".[ID]", " " & gssjid & ".[ID]") '考虑到本报表.[ID]的替换
                    If FormulaWhere.Text <> "" Then
                        FormulaWhere.Text = Replace(FormulaWhere.Text, gssjbid & "", gssjid & "")
                    End If
                Else
                    ' Reverse swap: every occurrence of the id, including inside longer tokens,
                    ' becomes the bracketed name, e.g. "T01.X" back to "[利润表].X".
                    FormulaContent.Text = Replace(FormulaContent.Text, gssjid & "", gssjbid & "") '换回当前表ID为id，但是不包含a3.id这一类的语句
                    FormulaContent.Text = Replace(FormulaContent.Text, " " & gssjid & ".[ID]", " " & gssjbid & ".[ID]") '考虑到本报表.[ID]的替换
                    If FormulaWhere.Text <> "" Then
                        FormulaWhere.Text = Replace(FormulaWhere.Text, gssjid & "", gssjbid & "")
                    End If
                End If
            End If
        Next

        '匹配本报表的where语句
        If Type = True Then '本报表类型变为本公司类型
            ' Turns the 本报表.{ marker from the TreeTable pass back into 本报表.[ before the TreeLocal
            ' entries are applied. Only Type True sets the marker, so only Type True needs this
            ' step.
            If FormulaType6.IsChecked = True Then '公式类型为变更公式
                If FormulaWhere.Text <> "" Then
                    FormulaWhere.Text = Replace(FormulaWhere.Text, "本报表.{", "本报表.[")
                End If
            End If
        End If
        ' TreeLocal pass: for formula types 1, 5 and 8, the id is written with a 本报表. prefix,
        ' tying these entries to the current report. Types 2, 3, 4 and 6 get the plain id.
        For ii = 1 To TreeLocal.Items.Count
            gssjid = Replace(TreeLocal.Items(ii - 1).Uid, "BBB.", "") '列表本表数据id
            gssjbid = "[" + TreeLocal.Items(ii - 1).Header + "]" '列表本表数据表id

            For jj = 1 To TreeLocal.Items(ii - 1).Items.Count
                ZDYWS_ZBID = Split(TreeLocal.Items(ii - 1).Items(jj - 1).Uid, "|") '列表指标id
                '替换计算指标
                If Type = True Then
                    If FormulaType1.IsChecked = True Or FormulaType5.IsChecked = True Then '公式类型为引用公式类型
                        If FormulaContent.Text <> "" Then
                            ' Example: child "A1|营业收入" turns "营业收入" into "本报表.A1". The False
                            ' branch only matches the prefixed form, so a bare "A1" is left as it
                            ' is.
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), "本报表." & ZDYWS_ZBID(0))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(1), "本报表." & ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType2.IsChecked = True Then '公式类型为现金流量表补充公式对
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType3.IsChecked = True Then '公式类型为财务报表项目注释公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType4.IsChecked = True Then '公式类型为分析过程
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType5.IsChecked = True Then '公式类型为直接赋值
                        For x As Integer = 1 To F.Rows.Count

                            ' SOURCE gets the 本报表. prefix but FILLFIELD gets the plain id; the
                            ' False branch undoes each cell in the same form.
                            F.Rows(x - 1)("SOURCE") = Replace(F.Rows(x - 1)("SOURCE"), ZDYWS_ZBID(1), "本报表." & ZDYWS_ZBID(0))
                            F.Rows(x - 1)("FILLFIELD") = Replace(F.Rows(x - 1)("FILLFIELD"), ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        Next
                    End If
                    ' Unlike types 1, 5 and 8, the change formula receives the plain id in
                    ' FormulaContent.
                    If FormulaType6.IsChecked = True Then '公式类型为变更公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType8.IsChecked = True Then '公式类型为风险分析数据提取公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), "本报表." & ZDYWS_ZBID(0))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(1), "本报表." & ZDYWS_ZBID(0))
                        End If
                    End If

                    If FormulaWhere.Text <> "" Then
                        ' For types 2, 3, 4 and 6, the where text uses plain ids. For all other
                        ' types, whether 本报表. is kept depends on the name itself.
                        If FormulaType2.IsChecked = True Or FormulaType3.IsChecked = True Or FormulaType4.IsChecked = True Or FormulaType6.IsChecked = True Then '公式类型为公司公式
                            FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        Else
                            ' Example: name "本报表.营业收入" with id "A1" turns "本报表.营业收入" into
                            ' "本报表.A1", keeping the prefix. A name without 本报表. is swapped for the
                            ' bare id.
                            If InStr(ZDYWS_ZBID(1), "本报表.") > 0 Then
                                FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(1), "本报表." & ZDYWS_ZBID(0))
                            Else
                                FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                            End If
                        End If
                    End If
                Else
                    If FormulaType1.IsChecked = True Or FormulaType5.IsChecked = True Then '公式类型为引用公式类型
                        If FormulaContent.Text <> "" Then
                            ' Only 本报表.-prefixed ids are turned back, mirroring the prefix added
                            ' when Type is True.
                            FormulaContent.Text = Replace(FormulaContent.Text, "本报表." & ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, "本报表." & ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType2.IsChecked = True Then '公式类型为现金流量表补充公式对
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType3.IsChecked = True Then '公式类型为财务报表项目注释公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType4.IsChecked = True Then '公式类型为分析过程
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType5.IsChecked = True Then '公式类型为直接赋值
                        For x As Integer = 1 To F.Rows.Count

                            ' SOURCE loses the prefix it got in the True direction, while
                            ' FILLFIELD swaps the plain id.
                            F.Rows(x - 1)("SOURCE") = Replace(F.Rows(x - 1)("SOURCE"), "本报表." & ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                            F.Rows(x - 1)("FILLFIELD") = Replace(F.Rows(x - 1)("FILLFIELD"), ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        Next
                    End If
                    If FormulaType6.IsChecked = True Then '公式类型为变更公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType8.IsChecked = True Then '公式类型为风险分析数据提取公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, "本报表." & ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, "本报表." & ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaWhere.Text <> "" Then
                        If FormulaType2.IsChecked = True Or FormulaType3.IsChecked = True Or FormulaType4.IsChecked = True Or FormulaType6.IsChecked = True Then '公式类型为公司公式
                            FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        Else
                            ' The test is on the name in both directions, so a given entry always
                            ' uses the same form, prefixed or bare, when going out and coming
                            ' back.
                            If InStr(ZDYWS_ZBID(1), "本报表.") > 0 Then
                                FormulaWhere.Text = Replace(FormulaWhere.Text, "本报表." & ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                            Else
                                FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                            End If
                        End If
                    End If
                End If
            Next
            ' Same table-level swap as in the TreeTable pass, and equally skipped when
            ' FormulaContent is empty.
            If FormulaContent.Text <> "" Then
                If Type = True Then
                    FormulaContent.Text = Replace(FormulaContent.Text, gssjbid & "", gssjid & "") '换回当前表ID为id，但是不包含a3.id这一类的语句
                    If FormulaWhere.Text <> "" Then
                        FormulaWhere.Text = Replace(FormulaWhere.Text, gssjbid & "", gssjid & "")
                        ' After the table name becomes its id, a 本报表.-qualified table reference
                        ' collapses to bare 本报表, e.g. "本报表.[利润表]" becomes "本报表.T01" and then
                        ' "本报表".
                        FormulaWhere.Text = Replace(FormulaWhere.Text, "本报表." & gssjid & "", "本报表")
                    End If
                Else
                    ' Reverse: ids go back to bracketed table names in FormulaContent and, when
                    ' present, in FormulaWhere.
                    FormulaContent.Text = Replace(FormulaContent.Text, gssjid & "", gssjbid & "") '换回当前表ID为id，但是不包含a3.id这一类的语句
                    If FormulaWhere.Text <> "" Then
                        FormulaWhere.Text = Replace(FormulaWhere.Text, gssjid & "", gssjbid & "")
                    End If
                End If
            End If
        Next
        '匹配其他报表的where语句
        For ii = 1 To TreeOther.Items.Count
            ' TreeOther pass: ids in FormulaContent, VC and F are written without the 本报表. prefix
            ' for every formula type.
            gssjid = Replace(TreeOther.Items(ii - 1).Uid, "BBB.", "") '列表本表数据id
            gssjbid = "[" + TreeOther.Items(ii - 1).Header + "]" '列表本表数据表id
            ' Child entries are applied in tree order on text already rewritten by the TreeTable
            ' and TreeLocal passes.
            For jj = 1 To TreeOther.Items(ii - 1).Items.Count
                ZDYWS_ZBID = Split(TreeOther.Items(ii - 1).Items(jj - 1).Uid, "|") '列表指标id
                '替换计算指标
                If Type = True Then
                    If FormulaType1.IsChecked = True Or FormulaType5.IsChecked = True Then '公式类型为引用公式类型
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType2.IsChecked = True Then '公式类型为现金流量表补充公式对
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType3.IsChecked = True Then '公式类型为财务报表项目注释公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType4.IsChecked = True Then '公式类型为分析过程
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    If FormulaType5.IsChecked = True Then '公式类型为直接赋值
                        ' Unlike the TreeTable pass, both SOURCE and FILLFIELD are rewritten here,
                        ' in both directions.
                        For x As Integer = 1 To F.Rows.Count

                            F.Rows(x - 1)("SOURCE") = Replace(F.Rows(x - 1)("SOURCE"), ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                            F.Rows(x - 1)("FILLFIELD") = Replace(F.Rows(x - 1)("FILLFIELD"), ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        Next
                    End If
                    If FormulaType8.IsChecked = True Then '公式类型为风险分析数据提取公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                    ' No type-specific split here: every formula type follows the 本报表. test on the
                    ' name, as in the TreeLocal rule.
                    If FormulaWhere.Text <> "" Then
                        If InStr(ZDYWS_ZBID(1), "本报表.") > 0 Then
                            FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(1), "本报表." & ZDYWS_ZBID(0))
                        Else
                            FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(1), ZDYWS_ZBID(0))
                        End If
                    End If
                Else
                    If FormulaType1.IsChecked = True Or FormulaType5.IsChecked = True Then '公式类型为引用公式类型
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType2.IsChecked = True Then '公式类型为现金流量表补充公式对
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType3.IsChecked = True Then '公式类型为财务报表项目注释公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType4.IsChecked = True Then '公式类型为分析过程
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    If FormulaType5.IsChecked = True Then '公式类型为直接赋值
                        For x As Integer = 1 To F.Rows.Count

                            F.Rows(x - 1)("SOURCE") = Replace(F.Rows(x - 1)("SOURCE"), ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                            F.Rows(x - 1)("FILLFIELD") = Replace(F.Rows(x - 1)("FILLFIELD"), ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        Next
                    End If
                    If FormulaType8.IsChecked = True Then '公式类型为风险分析数据提取公式
                        If FormulaContent.Text <> "" Then
                            FormulaContent.Text = Replace(FormulaContent.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                        If VC.Text <> "" Then
                            VC.Text = Replace(VC.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                    ' Mirror of the where rule above, again keyed on whether the name contains
                    ' 本报表.
                    If FormulaWhere.Text <> "" Then
                        If InStr(ZDYWS_ZBID(1), "本报表.") > 0 Then
                            FormulaWhere.Text = Replace(FormulaWhere.Text, "本报表." & ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        Else
                            FormulaWhere.Text = Replace(FormulaWhere.Text, ZDYWS_ZBID(0), ZDYWS_ZBID(1))
                        End If
                    End If
                End If
            Next
            ' For other reports only FormulaContent gets the table-level swap; FormulaWhere keeps
            ' whatever table names or ids the earlier passes left in it.
            If FormulaContent.Text <> "" Then
                If Type = True Then
                    FormulaContent.Text = Replace(FormulaContent.Text, gssjbid & "", gssjid & "") '换回当前表ID为id，但是不包含a3.id这一类的语句
                Else
                    FormulaContent.Text = Replace(FormulaContent.Text, gssjid & "", gssjbid & "") '换回当前表ID为id，但是不包含a3.id这一类的语句
                End If
            End If
        Next
    End Sub

End Class
