' Turns the designer's grids and lists into SQL text for a formula, putting the statement body in
' FormulaContent and the WHERE, GROUP BY and ORDER BY tail in FormulaWhere. GenerateSQL tests each
' FormulaType option in turn with separate If blocks. It reads field mappings from TQ for the
' fill-select, from HX for update, insert and transfer, and from F for type 5. The target tables
' come from ListHas, and the tables that can go into FROM come from TreeTable and TreeLocal. Table
' lookups run against SYS_TABLE through the shared CmdB, which is reset with ClearCmdB before its
' text and mode are set. Failed checks and lookup errors show a C1MessageBox and return False;
' success returns True.
Imports System.Data.Wpf.Sqlite
Imports Newtonsoft.Json
Imports C1.WPF
Imports C1.WPF.C1Chart
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports C1.WPF.DataGrid
Imports C1.WPF.RichTextBox
Imports System.Data.Wpf

Partial Public Class DesignFormula
    Inherits UserControl

    ''' <summary>
    ''' 生成SQL语句
    ''' </summary>
    Private Function GenerateSQL(ByVal MSG As Boolean) As Boolean
        ' FType and FLock form the suffix of each fill alias in the SELECT branch. FSTR gathers "
        ' AND [t].[ID] = [anchor].[ID]" join terms for the WHERE tail. FSTR1 and FSTR2 hold the
        ' ORDER BY and GROUP BY lists. FSTR3 starts as " FROM " and collects a comma-terminated
        ' table list that later steps trim.
        Dim FType As String
        Dim FLock As String
        Dim FSTR As String = ""
        Dim FSTR1 As String = ""
        Dim FSTR2 As String = ""
        Dim FSTR3 As String = " FROM "
        Try
            ' In the fill-select branch, each TQ row with a source field becomes a select item.
            ' Its alias encodes the fill table, the field alias and how the field is filled, and
            ' the output is split between FormulaContent and FormulaWhere.
            If FormulaType1.IsChecked = True Then 'SELECT 语句
                ' The fill table name is embedded in every alias, so nothing can be generated
                ' without it.
                If T_FillTable.Text = "" Then
                    C1MessageBox.Show("没有选择填充数据表，不能生成SQL语句！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Return False
                End If
                Dim FSTR0 As String = "SELECT "
                FSTR1 = " ORDER BY "
                FSTR2 = " GROUP BY "
                If IsDistinct.IsChecked = True Then
                    FSTR0 += "DISTINCT "
                End If

                For I As Integer = 1 To TQ.Rows.Count
                    ' Maps FILLTYPE to the tag appended to the alias. 填入值 becomes 填充 and 构建下拉
                    ' becomes 下拉, and four other values pass through unchanged. Any other value,
                    ' including an empty one, falls through to 构建关联.
                    If TQ.Rows(I - 1)("FILLTYPE") = "填入值" Then
                        FType = "填充"
                    Else
                        If TQ.Rows(I - 1)("FILLTYPE") = "构建下拉" Then
                            FType = "下拉"
                        Else
                            If TQ.Rows(I - 1)("FILLTYPE") = "自动编号" Then
                                FType = "自动编号"
                            Else
                                If TQ.Rows(I - 1)("FILLTYPE") = "按行列匹配" Then
                                    FType = "按行列匹配"
                                Else
                                    If TQ.Rows(I - 1)("FILLTYPE") = "构建多选" Then
                                        FType = "构建多选"
                                    Else
                                        If TQ.Rows(I - 1)("FILLTYPE") = "构建单选" Then
                                            FType = "构建单选"
                                        Else
                                            FType = "构建关联"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Only 填充, 下拉 and 自动编号 carry a lock suffix, 不锁定 or 并锁定 taken from FIELDLOCK;
                    ' the other four types get an empty suffix.
                    If FType = "按行列匹配" Or FType = "构建多选" Or FType = "构建单选" Or FType = "构建关联" Then
                        FLock = ""
                    Else
                        If TQ.Rows(I - 1)("FIELDLOCK") = False Then
                            FLock = "不锁定"
                        Else
                            FLock = "并锁定"
                        End If
                    End If

                    If TQ.Rows(I - 1)("SOURCEFIELD").ToString.Trim <> "" Then
                        ' Example: SOURCEFIELD "[A].[Qty]", fill table "Orders", FIELDALIAS "Qty",
                        ' FILLTYPE 填入值 and FIELDLOCK False give "[A].[Qty] AS
                        ' 本报表.[Orders].[Qty]x填充不锁定," followed by a newline.
                        FSTR0 += TQ.Rows(I - 1)("SOURCEFIELD").ToString.Trim + " AS 本报表.[" + T_FillTable.Text + "].[" + TQ.Rows(I - 1)("FIELDALIAS") + "]x" + FType + FLock + "," + Environment.NewLine
                    End If

                    ' Rows without a source field never enter ORDER BY. SORTTYPE 升序 adds ASC and
                    ' 降序 adds DESC, each term ending in a comma that is trimmed later.
                    If (TQ.Rows(I - 1)("SOURCEFIELD").ToString.Trim <> "") And TQ.Rows(I - 1)("SORTTYPE") = "升序" Then
                        FSTR1 += TQ.Rows(I - 1)("SOURCEFIELD") + " ASC,"
                    End If
                    If (TQ.Rows(I - 1)("SOURCEFIELD").ToString.Trim <> "") And TQ.Rows(I - 1)("SORTTYPE") = "降序" Then
                        FSTR1 += TQ.Rows(I - 1)("SOURCEFIELD") + " DESC,"
                    End If

                    ' With grouping on, only plain fields go into GROUP BY. A source containing
                    ' one of the Chinese aggregate markers 合计(, 计数(, 平均(, 最大值( or 最小值( is left
                    ' out, because it is the aggregated value.
                    If TQ.Rows(I - 1)("SOURCEFIELD").ToString.Trim <> "" And IsGroup.IsChecked = True Then
                        If InStr(TQ.Rows(I - 1)("SOURCEFIELD"), "合计(") = 0 And InStr(TQ.Rows(I - 1)("SOURCEFIELD"), "计数(") = 0 And InStr(TQ.Rows(I - 1)("SOURCEFIELD"), "平均(") = 0 _
                           And InStr(TQ.Rows(I - 1)("SOURCEFIELD"), "最大值(") = 0 And InStr(TQ.Rows(I - 1)("SOURCEFIELD"), "最小值(") = 0 Then
                            FSTR2 += TQ.Rows(I - 1)("SOURCEFIELD") + ","
                        End If
                    End If

                Next

                ' If no row contributed, FSTR0 is still only the keyword prefix, so this
                ' comparison detects an empty select list.
                If FSTR0 = "SELECT DISTINCT " Or FSTR0 = "SELECT " Then
                    C1MessageBox.Show("没有选择来源字段，不能生成！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Return False
                End If

                ' Strips the final comma and newline, then puts the newline back. With the
                ' two-character Windows newline, three characters are cut from "...x填充不锁定,\r\n"
                ' and "\r\n" is appended again.
                FSTR0 = Left(FSTR0, FSTR0.Length - Environment.NewLine.Length - 1) + Environment.NewLine

                ' Removes the last character. That is the trailing comma when terms were added,
                ' otherwise the trailing space, so an unused clause becomes exactly " ORDER BY" or
                ' " GROUP BY", which the later comparisons test for.
                FSTR1 = Left(FSTR1, FSTR1.Length - 1)
                FSTR2 = Left(FSTR2, FSTR2.Length - 1)

                FSTR0 += " FROM "
                ' The FROM part depends on how many tables ListHas holds: none uses T_0, one uses
                ' that item's Content, and more build joins from SYS_TABLE.
                If ListHas.Items.Count = 0 Then
                    FSTR0 += " T_0 "
                    ' Left drops the trailing space of " T_0 ".
                    FormulaContent.Text = Left(FSTR0, FSTR0.Length - 1)
                    FormulaWhere.Text = "WHERE 1=1 "
                    ' Removing spaces makes a condition made only of spaces count as empty, so
                    ' "AND" is never appended to nothing.
                    Dim TXT As String = Replace((TQ_FormulaWhere.Text), " ", "")
                    If TQ_FormulaWhere.Text <> "" And TXT <> "" Then
                        FormulaWhere.Text += "AND " + TQ_FormulaWhere.Text
                    End If
                    ' GROUP BY is attached only when grouping collected plain fields and the
                    ' select list holds an aggregate marker. ORDER BY is appended after it,
                    ' keeping the order WHERE, GROUP BY, ORDER BY.
                    If (FSTR2 <> " GROUP BY") And (InStr(FSTR0, "合计(") > 0 Or InStr(FSTR0, "计数(") > 0 Or InStr(FSTR0, "平均(") > 0 _
                       Or InStr(FSTR0, "最大值(") > 0 Or InStr(FSTR0, "最小值(") > 0) Then
                        FormulaWhere.Text += FSTR2
                    End If
                    If FSTR1 <> " ORDER BY" Then
                        FormulaWhere.Text += FSTR1
                    End If
                ElseIf ListHas.Items.Count = 1 Then
                    ' Left removes the trailing comma of " [name] ,", leaving the space before it.
                    FSTR0 += " [" + ListHas.Items(0).Content + "] ,"
                    FormulaContent.Text = Left(FSTR0, FSTR0.Length - 1)
                    FormulaWhere.Text = "WHERE 1=1 "
                    Dim TXT As String = Replace((TQ_FormulaWhere.Text), " ", "")
                    If TQ_FormulaWhere.Text <> "" And TXT <> "" Then
                        FormulaWhere.Text += "AND " + TQ_FormulaWhere.Text
                    End If
                    If (FSTR2 <> " GROUP BY") And (InStr(FSTR0, "合计(") > 0 Or InStr(FSTR0, "计数(") > 0 Or InStr(FSTR0, "平均(") > 0 _
                       Or InStr(FSTR0, "最大值(") > 0 Or InStr(FSTR0, "最小值(") > 0) Then
                        FormulaWhere.Text += FSTR2
                    End If
                    If FSTR1 <> " ORDER BY" Then
                        FormulaWhere.Text += FSTR1
                    End If
                Else
                    ' FSTR01 is the quoted TID list and FSTR02 the join expression under
                    ' construction. FSTR2Y records whether that expression has started, and FSTR2M
                    ' whether the current row joined anything.
                    Dim FSTR01 As String = ""
                    Dim FSTR02 As String = ""
                    Dim dtCmd As New DataTable
                    Dim FSTR2Y As Integer = 0
                    Dim FSTR2M As Boolean = False

                    For i As Integer = 1 To ListHas.Items.Count
                        ' The Tag holds fields separated by "|". The first is a TID, with single
                        ' quotes doubled so it stays inside its SQL string literal.
                        Dim Txt() As String = Split(ListHas.Items(i - 1).Tag, "|")
                        FSTR01 += "'" + Replace(Txt(0), "'", "''") + "',"
                    Next
                    FSTR01 = Left(FSTR01, FSTR01.Length - 1)
                    ClearCmdB()
                    ' YN is a per-row flag that starts as '0' and is set to True once the row has
                    ' been absorbed into a join. Ordering by RID keeps the rows of one RID next to
                    ' each other.
                    CmdB.CommandText = "SELECT TID,RID,TABLENAME,TABLEALIAS,TABLETYPE,'0' AS YN FROM SYS_TABLE WHERE TID IN (" + FSTR01 + ") ORDER BY RID,TABLETYPE,SEQ"
                    CmdB.ExecuteType = DbExecuteType.Reader
                    CmdB.CommandType = DbCommandType.Text
                    Dim RES = CmdB.Execute()
                    If RES.ErrMsg = "" Then
                        dtCmd = RES.ReaderResult
                        ' The reader result is detached from RES before collecting, leaving dtCmd
                        ' as the table's holder.
                        RES.ReaderResult = Nothing
                        RES = Nothing
                        GC.Collect()

                        ' Each row not yet absorbed starts a group. Every other unabsorbed row
                        ' with the same RID but a different TID is joined to it on ID and marked
                        ' absorbed, so each table appears once in FROM.
                        For I As Integer = 1 To dtCmd.Rows.Count
                            If dtCmd.Rows(I - 1)("YN") = False Then
                                FSTR2M = False
                                For J As Integer = 1 To dtCmd.Rows.Count
                                    If (dtCmd.Rows(I - 1)("TID") <> dtCmd.Rows(J - 1)("TID")) And (dtCmd.Rows(I - 1)("RID") = dtCmd.Rows(J - 1)("RID")) Then
                                        If dtCmd.Rows(J - 1)("YN") = False Then
                                            If FSTR2Y = 0 Then
                                                FSTR2Y = 1
                                                If dtCmd.Rows(I - 1)("TABLETYPE") = 1 Then
                                                    FSTR02 = " [" + dtCmd.Rows(I - 1)("TABLEALIAS") + "] LEFT JOIN [" + dtCmd.Rows(J - 1)("TABLEALIAS") + "] On [" + dtCmd.Rows(I - 1)("TABLEALIAS") + "].[ID] = [" + dtCmd.Rows(J - 1)("TABLEALIAS") + "].[ID]"
                                                Else
                                                    FSTR02 = " [" + dtCmd.Rows(I - 1)("TABLEALIAS") + "] INNER JOIN [" + dtCmd.Rows(J - 1)("TABLEALIAS") + "] On [" + dtCmd.Rows(I - 1)("TABLEALIAS") + "].[ID] = [" + dtCmd.Rows(J - 1)("TABLEALIAS") + "].[ID]"
                                                End If
                                            Else

                                                ' Later partners wrap the existing expression. For
                                                ' rows A (TABLETYPE 1), B and C sharing one RID, A
                                                ' and B give "[A] LEFT JOIN [B] On [A].[ID] =
                                                ' [B].[ID]". C then gives "[C] RIGHT JOIN ( that
                                                ' expression ) On [A].[ID] = [C].[ID]", so every row
                                                ' of A is kept.
                                                If dtCmd.Rows(I - 1)("TABLETYPE") = 1 Then
                                                    FSTR02 = " [" + dtCmd.Rows(J - 1)("TABLEALIAS") + "] RIGHT JOIN (" + FSTR02 + ") On [" + dtCmd.Rows(I - 1)("TABLEALIAS") + "].[ID] = [" + dtCmd.Rows(J - 1)("TABLEALIAS") + "].[ID]"
                                                Else
                                                    FSTR02 = " [" + dtCmd.Rows(J - 1)("TABLEALIAS") + "] INNER JOIN (" + FSTR02 + ") On [" + dtCmd.Rows(I - 1)("TABLEALIAS") + "].[ID] = [" + dtCmd.Rows(J - 1)("TABLEALIAS") + "].[ID]"
                                                End If
                                            End If
                                            dtCmd.Rows(J - 1)("YN") = True
                                            FSTR2M = True
                                        End If
                                    End If
                                Next
                                ' A row with no partner is listed alone; otherwise the finished
                                ' join is listed and the join state is reset for the next group.
                                ' Entries are separated by commas, so separate groups form a cross
                                ' product that the WHERE text filters.
                                If FSTR2M = False Then
                                    FSTR0 += " [" + dtCmd.Rows(I - 1)("TABLEALIAS").ToString + "] ,"
                                Else
                                    FSTR0 += FSTR02 + " ,"
                                    FSTR02 = ""
                                    FSTR2Y = 0
                                End If
                            End If
                        Next
                        ' Drops the trailing comma after the last FROM entry.
                        FormulaContent.Text = Left(FSTR0, FSTR0.Length - 1)
                        FormulaWhere.Text = "WHERE 1=1 "
                        Dim TXT As String = Replace((TQ_FormulaWhere.Text), " ", "")
                        If TQ_FormulaWhere.Text <> "" And TXT <> "" Then
                            FormulaWhere.Text += "AND " + TQ_FormulaWhere.Text
                        End If
                        If (FSTR2 <> " GROUP BY") And (InStr(FSTR0, "合计(") > 0 Or InStr(FSTR0, "计数(") > 0 Or InStr(FSTR0, "平均(") > 0 _
                           Or InStr(FSTR0, "最大值(") > 0 Or InStr(FSTR0, "最小值(") > 0) Then
                            FormulaWhere.Text += FSTR2
                        End If
                        If FSTR1 <> " ORDER BY" Then
                            FormulaWhere.Text += FSTR1
                        End If
                    Else
                        ' A lookup error is shown here and the function returns False.
                        C1MessageBox.Show(RES.ErrMsg, MsgT3 + "E4042", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        Return False
                    End If
                End If

            End If

            ' UPDATE (type 2), INSERT from a main table (type 3) and INSERT into a blank table
            ' (type 4) all use the first ListHas item as target and read their mappings from HX.
            If FormulaType2.IsChecked = True Or FormulaType3.IsChecked = True Or FormulaType4.IsChecked = True Then 'INSERT INTO 语句
                If ListHas.Items.Count = 0 Then
                    C1MessageBox.Show("没有选择目的表，不能生成SQL语句！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Return False
                End If
                If FormulaType2.IsChecked = True Then
                    Dim FieldContent As String '直接SQL
                    ' Each HX row with a source becomes "[target].[alias] = source , " followed by
                    ' a newline.
                    FieldContent = "UPDATE [" + ListHas.Items(0).CONTENT + "] SET "
                    For I As Integer = 1 To HX.Rows.Count
                        If HX.Rows(I - 1)("SOURCEFIELD").ToString.Trim <> "" Then
                            FieldContent += "[" + ListHas.Items(0).CONTENT + "].[" + HX.Rows(I - 1)("FIELDALIAS") + "] = " + HX.Rows(I - 1)("SOURCEFIELD") + " , " + Environment.NewLine
                        End If
                    Next
                    ' The string is unchanged only when no HX row had a source field.
                    If FieldContent = "UPDATE [" + ListHas.Items(0).CONTENT + "] SET " Then  '没有选择字段
                        C1MessageBox.Show("没有设置字段，不能生成！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Return False
                    End If
                    Dim FieldTxt As String = ""
                    ' TreeTable items join FROM only if "[name]." occurs in the SET list or the
                    ' user condition. The first item is the anchor that every later referenced
                    ' TreeTable item is matched to on ID, even when the anchor itself is not
                    ' referenced.
                    For I As Integer = 1 To TreeTable.Items.Count
                        Dim Str As String = CType(TreeTable.Items(I - 1), Object).Header.ToString
                        If I = 1 Then
                            FieldTxt = Str
                            If InStr(FieldContent + HX_FormulaWhere.Text, "[" + Str + "].") > 0 Then
                                FSTR3 += "[" + Str + "],"
                            End If
                        Else
                            If InStr(FieldContent + HX_FormulaWhere.Text, "[" + Str + "].") > 0 Then
                                FSTR3 += "[" + Str + "],"
                                FSTR += " AND [" + Str + "].[ID] = [" + FieldTxt + "].[ID]"
                            End If
                        End If
                    Next
                    ' The first TreeLocal item is added if not already present and then becomes
                    ' the anchor. Later TreeLocal items are added only when referenced, and are
                    ' joined on ID to whichever anchor is current.
                    For I As Integer = 1 To TreeLocal.Items.Count
                        Dim Str As String = CType(TreeLocal.Items(I - 1), Object).Header.ToString
                        If I = 1 Then
                            If InStr(FSTR3, "[" + Str + "]") = 0 Then
                                FSTR3 += "[" + Str + "],"
                                FieldTxt = Str
                            End If
                        Else
                            If InStr(FieldContent + HX_FormulaWhere.Text, "[" + Str + "].") > 0 Then
                                If InStr(FSTR3, "[" + Str + "]") = 0 Then
                                    FSTR3 += "[" + Str + "],"
                                End If

                                FSTR += " AND [" + Str + "].[ID] = [" + FieldTxt + "].[ID]"
                            End If
                        End If
                    Next
                    ' With no referenced table FSTR3 is still " FROM ", so the UPDATE gets no FROM
                    ' clause; otherwise the trailing comma is removed.
                    If FSTR3 = " FROM " Then
                        FSTR3 = ""
                    Else
                        FSTR3 = Left(FSTR3, FSTR3.Length - 1)
                    End If

                    ' Cutting four characters removes the comma, the space after it and the
                    ' newline from the last assignment. So "... = src , \r\n" becomes "... = src "
                    ' ahead of the FROM list.
                    FormulaContent.Text = Left(FieldContent, FieldContent.Length - 4) + FSTR3
                    FormulaWhere.Text = ""
                    Dim TXT As String = Replace((HX_FormulaWhere.Text), " ", "")
                    If TXT <> "" Then
                        ' The join conditions in FSTR start with " AND ", so they are appended
                        ' directly after the parenthesised user condition or after 1=1.
                        FormulaWhere.Text = "WHERE (" + HX_FormulaWhere.Text + ")" + FSTR
                    Else
                        FormulaWhere.Text = "WHERE 1=1 " + FSTR
                    End If
                End If
                ' Type 3 copies rows into the target, keyed by the ID of the main table in the
                ' target's RID group.
                If FormulaType3.IsChecked = True Then
                    Dim FieldContent As String '选择目的表
                    Dim FieldContent0 As String = ""
                    Dim FieldContent1 As String = ""
                    ' The Tag must split into exactly two parts; the first is the TID used in the
                    ' lookup below.
                    Dim TxtArr() As String = Split(ListHas.Items(0).Tag, "|")
                    If TxtArr.Length <> 2 Then
                        C1MessageBox.Show("解析表名出错！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Return False
                    End If
                    ClearCmdB()
                    ' Finds the table with TABLETYPE 1 that shares the target's RID; only the
                    ' first returned row is used.
                    CmdB.CommandText = "SELECT TABLENAME FROM SYS_TABLE WHERE TABLETYPE =1 AND  RID=(SELECT RID FROM SYS_TABLE WHERE  TID='" + Replace(TxtArr(0), "'", "''") + "')"
                    CmdB.ExecuteType = DbExecuteType.Reader
                    CmdB.CommandType = DbCommandType.Text
                    Dim RES = CmdB.Execute()
                    If RES.ErrMsg <> "" Then
                        C1MessageBox.Show(RES.ErrMsg, MsgT3 + "E4042", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        Return False
                    Else
                        If RES.ReaderResult.Rows.Count > 0 Then
                            FieldContent1 = "[" + RES.ReaderResult.Rows(0)("TABLENAME").ToString + "]"
                        Else
                            C1MessageBox.Show("没有找到目的主表名称！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            Return False
                        End If
                    End If
                    ' The target's [ID] column comes first and is filled from the main table's ID,
                    ' so the column and value lists stay aligned.
                    FieldContent = "INSERT INTO [" + ListHas.Items(0).CONTENT + "] ([ID],"
                    FieldContent0 = " SELECT " + FieldContent1 + ".[ID], "

                    ' Only HX rows with a non-blank SOURCEFIELD add a column and its matching
                    ' value.
                    For I As Integer = 1 To HX.Rows.Count
                        If HX.Rows(I - 1)("SOURCEFIELD").ToString.Trim <> "" Then
                            FieldContent += "[" + ListHas.Items(0).CONTENT + "].[" + HX.Rows(I - 1)("FIELDALIAS") + "],"
                            FieldContent0 += HX.Rows(I - 1)("SOURCEFIELD") + ","
                        End If
                    Next
                    ' Closes the column list and drops the trailing comma of the value list.
                    FieldContent = Left(FieldContent, FieldContent.Length - 1) + ")"
                    FieldContent0 = Left(FieldContent0, FieldContent0.Length - 1)
                    Dim FieldTxt As String = ""
                    ' The first TreeLocal item is always in FROM and is the anchor. Later items
                    ' are added only when referenced in the columns, values or condition.
                    For I As Integer = 1 To TreeLocal.Items.Count

                        Dim Str As String = CType(TreeLocal.Items(I - 1), Object).Header.ToString
                        If I = 1 Then
                            FSTR3 += "[" + Str + "],"
                            FieldTxt = Str

                        Else
                            If InStr(FieldContent + FieldContent0 + HX_FormulaWhere.Text, "[" + Str + "].") > 0 Then
                                FSTR3 += "[" + Str + "],"
                                FSTR += " AND [" + Str + "].[ID] = [" + FieldTxt + "].[ID]"
                            End If
                        End If
                    Next

                    ' FSTR3 ends with a comma, so the main table becomes the last FROM entry.
                    ' Example: target T, main M, TreeLocal L1 and one HX row mapping f to src give
                    ' "INSERT INTO [T] ([ID],[T].[f]) SELECT [M].[ID], src FROM [L1],[M]".
                    FormulaContent.Text = FieldContent + FieldContent0 + FSTR3 + FieldContent1
                    FormulaWhere.Text = ""
                    Dim TXT As String = Replace((HX_FormulaWhere.Text), " ", "")
                    If TXT <> "" Then
                        ' Here the user condition is not wrapped in parentheses before the join
                        ' terms are appended.
                        FormulaWhere.Text = "WHERE " + HX_FormulaWhere.Text + FSTR

                    Else
                        FormulaWhere.Text = "WHERE 1=1 " + FSTR
                    End If
                    ' Returning here skips the type 5 to type 8 checks and the completion message,
                    ' even when MSG is True.
                    Return True
                End If
                ' Type 4 inserts rows with newly generated IDs instead of copying an existing ID.
                If FormulaType4.IsChecked = True Then
                    Dim FieldContent As String '空白表
                    Dim FieldContent0 As String = ""
                    Dim TxtArr() As String = Split(ListHas.Items(0).Tag, "|")
                    If TxtArr.Length <> 2 Then
                        C1MessageBox.Show("解析表名出错！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Return False
                    End If
                    Dim FieldContent1 As String
                    ' A first Tag part ending in ".dbu" skips both the main-table check and the
                    ' system columns.
                    If Right(TxtArr(0), 4) <> ".dbu" Then
                        ClearCmdB()
                        ' The target itself must be a TABLETYPE 1 table; an empty result is
                        ' reported as the target not being a main table.
                        CmdB.CommandText = "SELECT TABLENAME FROM SYS_TABLE WHERE TABLETYPE =1 AND TID='" + Replace(TxtArr(0), "'", "''") + "'"
                        CmdB.ExecuteType = DbExecuteType.Reader
                        CmdB.CommandType = DbCommandType.Text
                        Dim RES = CmdB.Execute()
                        If RES.ErrMsg <> "" Then
                            C1MessageBox.Show(RES.ErrMsg, MsgT3 + "E4043", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                            Return False
                        Else
                            If RES.ReaderResult.Rows.Count > 0 Then
                                FieldContent1 = "[" + RES.ReaderResult.Rows(0)("TABLENAME").ToString + "]"
                            Else
                                C1MessageBox.Show("目的表不是主表，不能新增！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                Return False
                            End If
                        End If
                        ' Besides the mapped columns, a main table gets ID from NEWID() and an
                        ' empty WFID. CUID, CDID, CUNAME and CDATE receive four #-prefixed tokens
                        ' written verbatim into the SQL.
                        FieldContent = "INSERT INTO [" + ListHas.Items(0).CONTENT + "] ([ID],[CUID],[CDID],[CUNAME],[CDATE],[WFID],"
                        FieldContent0 = " SELECT NEWID(),#当前用户ID,#当前用户部门ID,#当前用户姓名,#当前日期时间,'',"
                        RES.ReaderResult = Nothing
                        RES = Nothing
                    Else
                        FieldContent = "INSERT INTO [" + ListHas.Items(0).CONTENT + "] ("
                        FieldContent0 = " SELECT "
                    End If
                    ' As in type 3, only HX rows with a non-blank source add a column and its
                    ' value.
                    For I As Integer = 1 To HX.Rows.Count
                        If HX.Rows(I - 1)("SOURCEFIELD").ToString.Trim <> "" Then
                            FieldContent += "[" + ListHas.Items(0).CONTENT + "].[" + HX.Rows(I - 1)("FIELDALIAS") + "],"
                            FieldContent0 += HX.Rows(I - 1)("SOURCEFIELD") + ","
                        End If
                    Next
                    FieldContent = Left(FieldContent, FieldContent.Length - 1) + ")"
                    FieldContent0 = Left(FieldContent0, FieldContent0.Length - 1)
                    Dim FieldTxt As String = ""
                    ' Builds FROM and the ID joins from TreeLocal as in type 3, but adds no main
                    ' table.
                    For I As Integer = 1 To TreeLocal.Items.Count
                        Dim Str As String = CType(TreeLocal.Items(I - 1), Object).Header.ToString
                        If I = 1 Then
                            FSTR3 += "[" + Str + "],"
                            FieldTxt = Str

                        Else
                            If InStr(FieldContent + FieldContent0 + HX_FormulaWhere.Text, "[" + Str + "].") > 0 Then
                                FSTR3 += "[" + Str + "],"
                                FSTR += " AND [" + Str + "].[ID] = [" + FieldTxt + "].[ID]"
                            End If
                        End If
                    Next
                    ' Trims the trailing comma; if TreeLocal is empty, this cuts the final space
                    ' of " FROM ".
                    FSTR3 = Left(FSTR3, FSTR3.Length - 1)
                    FormulaContent.Text = FieldContent + FieldContent0 + FSTR3
                    FormulaWhere.Text = ""
                    Dim TXT As String = Replace((HX_FormulaWhere.Text), " ", "")
                    If TXT <> "" Then
                        FormulaWhere.Text = "WHERE (" + HX_FormulaWhere.Text + ")" + FSTR
                    Else
                        ' Both forms put the condition in parentheses, so the appended " AND" join
                        ' terms apply to the whole condition.
                        FormulaWhere.Text = "WHERE (1=1) " + FSTR
                    End If
                    ' Like type 3, this returns before the later branches and the completion
                    ' message.
                    Return True
                End If
            End If

            ' Type 5 builds a plain SELECT from the F grid straight into FormulaContent. It uses
            ' SOURCE and SOURCEALIAS, a numeric SORTTYPE, and both Chinese and English aggregate
            ' names.
            If FormulaType5.IsChecked = True Then  'SELECT 语句
                Dim FSTR0 As String
                FormulaContent.Text = "SELECT "
                FSTR2 = " GROUP BY "
                FSTR1 = " ORDER BY "
                If IsDistinct.IsChecked = True Then
                    FormulaContent.Text += "Distinct "
                End If
                For I As Integer = 1 To F.Rows.Count
                    ' A row joins the select list only when SOURCE, FILLFIELD and SOURCEALIAS are
                    ' present and SOURCE is not blank.
                    If F.Rows(I - 1)("SOURCE") IsNot Nothing And F.Rows(I - 1)("FILLFIELD") IsNot Nothing And F.Rows(I - 1)("SOURCEALIAS") IsNot Nothing AndAlso F.Rows(I - 1)("SOURCE").ToString.Trim <> "" Then
                        FormulaContent.Text += F.Rows(I - 1)("SOURCE").ToString.Trim + " AS " + F.Rows(I - 1)("SOURCEALIAS").ToString.Trim + ","
                    End If
                    If F.Rows(I - 1)("SOURCE") IsNot Nothing And IsGroup.IsChecked = True Then
                        If F.Rows(I - 1)("SOURCE").ToString.Trim <> "" Then
                            ' A source containing any of ten aggregate markers, the Chinese ones
                            ' or SUM(, COUNT(, AVG(, MAX( and MIN(, stays out of GROUP BY.
                            If InStr(F.Rows(I - 1)("SOURCE"), "合计(") = 0 And InStr(F.Rows(I - 1)("SOURCE"), "计数(") = 0 And InStr(F.Rows(I - 1)("SOURCE"), "平均(") = 0 _
                           And InStr(F.Rows(I - 1)("SOURCE"), "最大值(") = 0 And InStr(F.Rows(I - 1)("SOURCE"), "最小值(") = 0 _
                           And InStr(F.Rows(I - 1)("SOURCE"), "SUM(") = 0 And InStr(F.Rows(I - 1)("SOURCE"), "COUNT(") = 0 And InStr(F.Rows(I - 1)("SOURCE"), "AVG(") = 0 _
                           And InStr(F.Rows(I - 1)("SOURCE"), "MAX(") = 0 And InStr(F.Rows(I - 1)("SOURCE"), "MIN(") = 0 Then
                                FSTR2 += F.Rows(I - 1)("SOURCE").ToString.Trim + ","
                            End If
                        End If
                    End If
                    ' SORTTYPE 1 sorts ascending and 2 descending; any other value leaves the
                    ' field unsorted.
                    If F.Rows(I - 1)("SOURCE") IsNot Nothing And F.Rows(I - 1)("SORTTYPE") = 1 Then
                        If F.Rows(I - 1)("SOURCE").ToString.Trim <> "" Then
                            FSTR1 += F.Rows(I - 1)("SOURCE") + " ASC,"
                        End If
                    Else
                        If F.Rows(I - 1)("SOURCE") IsNot Nothing And F.Rows(I - 1)("SORTTYPE") = 2 Then
                            If F.Rows(I - 1)("SOURCE").ToString.Trim <> "" Then
                                FSTR1 += F.Rows(I - 1)("SOURCE") + " DESC,"
                            End If
                        End If
                    End If
                Next
                ' As in the first branch, cutting one character leaves exactly " GROUP BY" or "
                ' ORDER BY" when nothing was collected.
                FSTR2 = Left(FSTR2, FSTR2.Length - 1)
                FSTR1 = Left(FSTR1, FSTR1.Length - 1)
                ' Errors while building FROM and the tail are caught here and reported under their
                ' own code.
                Try
                    ' Replaces the trailing comma of the last select item with the FROM keyword.
                    FormulaContent.Text = Left(FormulaContent.Text, FormulaContent.Text.Length - 1) + " FROM "
                    If ListHas.Items.Count = 0 Then
                        FormulaContent.Text += " T_0 "
                        FormulaContent.Text = Left(FormulaContent.Text, FormulaContent.Text.Length - 1)

                        ' In this branch FormulaWhere starts with a space before WHERE, and the
                        ' user condition comes from LB_FormulaWhere.
                        Dim TXT As String = Replace((LB_FormulaWhere.Text), " ", "")
                        If LB_FormulaWhere.Text <> "" And TXT <> "" Then
                            FormulaWhere.Text = " WHERE 1=1 AND " + LB_FormulaWhere.Text
                        Else
                            FormulaWhere.Text = " WHERE 1=1 "
                        End If

                        FSTR0 = FormulaContent.Text
                        ' GROUP BY is attached when the select text holds a Chinese or an English
                        ' aggregate marker.
                        If FSTR2 <> " GROUP BY" Then
                            If InStr(FSTR0, "合计(") > 0 Or InStr(FSTR0, "计数(") > 0 Or InStr(FSTR0, "平均(") > 0 _
                               Or InStr(FSTR0, "最大值(") > 0 Or InStr(FSTR0, "最小值(") > 0 Then
                                FormulaWhere.Text += FSTR2
                            End If
                            If InStr(FSTR0, "SUM(") > 0 Or InStr(FSTR0, "COUNT(") > 0 Or InStr(FSTR0, "AVG(") > 0 _
                               Or InStr(FSTR0, "MAX(") > 0 Or InStr(FSTR0, "MIN(") > 0 Then
                                FormulaWhere.Text += FSTR2
                            End If
                        End If
                        If FSTR1 <> " ORDER BY" Then
                            FormulaWhere.Text += FSTR1
                        End If
                    Else
                        If ListHas.Items.Count = 1 Then
                            ' For a single table, the second Tag part is used as the table name
                            ' instead of the item's Content.
                            Dim TxtArr() As String = Split(CType(ListHas.Items(0), Object).Tag.ToString, "|")
                            FormulaContent.Text += " [" + TxtArr(1) + "]  "
                            ' Of the two spaces after the bracketed name, one is removed.
                            FormulaContent.Text = Left(FormulaContent.Text, FormulaContent.Text.Length - 1)
                            Dim TXT As String = Replace((LB_FormulaWhere.Text), " ", "")
                            If LB_FormulaWhere.Text <> "" And TXT <> "" Then
                                FormulaWhere.Text = " WHERE 1=1 AND " + LB_FormulaWhere.Text
                            Else
                                FormulaWhere.Text = " WHERE 1=1 "
                            End If

                            FSTR0 = FormulaContent.Text
                            If FSTR2 <> " GROUP BY" Then
                                If InStr(FSTR0, "合计(") > 0 Or InStr(FSTR0, "计数(") > 0 Or InStr(FSTR0, "平均(") > 0 _
                                   Or InStr(FSTR0, "最大值(") > 0 Or InStr(FSTR0, "最小值(") > 0 Then
                                    FormulaWhere.Text += FSTR2
                                End If
                                If InStr(FSTR0, "SUM(") > 0 Or InStr(FSTR0, "COUNT(") > 0 Or InStr(FSTR0, "AVG(") > 0 _
                                   Or InStr(FSTR0, "MAX(") > 0 Or InStr(FSTR0, "MIN(") > 0 Then
                                    FormulaWhere.Text += FSTR2
                                End If
                            End If
                            If FSTR1 <> " ORDER BY" Then
                                FormulaWhere.Text += FSTR1
                            End If
                        Else
                            '多表需要连接   
                            Dim FSTR01 As String = ""
                            Dim FSTR02 As String = ""
                            Dim dtCmd As New DataTable
                            Dim FSTR2Y As Integer = 0
                            Dim FSTR2M As Boolean = False
                            ' This is the same join builder as in the fill-select branch, but it
                            ' uses TABLENAME instead of TABLEALIAS and leaves the ID columns
                            ' unbracketed.
                            For i As Integer = 1 To ListHas.Items.Count
                                Dim Txt() As String = Split(ListHas.Items(i - 1).Tag, "|")
                                FSTR01 += "'" + Replace(Txt(0), "'", "''") + "',"
                            Next
                            FSTR01 = Left(FSTR01, FSTR01.Length - 1)

                            ClearCmdB()
                            CmdB.CommandText = "SELECT TID,RID,TABLENAME,TABLEALIAS,TABLETYPE,'0' AS YN FROM SYS_TABLE WHERE TID IN (" + FSTR01 + ") ORDER BY RID,TABLETYPE,SEQ"
                            CmdB.ExecuteType = DbExecuteType.Reader
                            CmdB.CommandType = DbCommandType.Text
                            Dim RES = CmdB.Execute()
                            If RES.ErrMsg = "" Then
                                dtCmd = RES.ReaderResult
                                RES.ReaderResult = Nothing
                                RES = Nothing
                                GC.Collect()

                                For I As Integer = 1 To dtCmd.Rows.Count
                                    If dtCmd.Rows(I - 1)("YN") = False Then
                                        FSTR2M = False
                                        For J As Integer = 1 To dtCmd.Rows.Count
                                            If (dtCmd.Rows(I - 1)("TID") <> dtCmd.Rows(J - 1)("TID")) And (dtCmd.Rows(I - 1)("RID") = dtCmd.Rows(J - 1)("RID")) Then
                                                If dtCmd.Rows(J - 1)("YN") = False Then
                                                    If FSTR2Y = 0 Then
                                                        FSTR2Y = 1
                                                        If dtCmd.Rows(I - 1)("TABLETYPE") = 1 Then
                                                            FSTR02 = " [" + dtCmd.Rows(I - 1)("TABLENAME") + "] LEFT JOIN [" + dtCmd.Rows(J - 1)("TABLENAME") + "] ON [" + dtCmd.Rows(I - 1)("TABLENAME") + "].ID = [" + dtCmd.Rows(J - 1)("TABLENAME") + "].ID"
                                                        Else
                                                            FSTR02 = " [" + dtCmd.Rows(I - 1)("TABLENAME") + "] INNER JOIN [" + dtCmd.Rows(J - 1)("TABLENAME") + "] ON [" + dtCmd.Rows(I - 1)("TABLENAME") + "].ID = [" + dtCmd.Rows(J - 1)("TABLENAME") + "].ID"
                                                        End If
                                                    Else

                                                        If dtCmd.Rows(I - 1)("TABLETYPE") = 1 Then
                                                            FSTR02 = " [" + dtCmd.Rows(J - 1)("TABLENAME") + "] RIGHT JOIN (" + FSTR02 + ") ON [" + dtCmd.Rows(I - 1)("TABLENAME") + "].ID = [" + dtCmd.Rows(J - 1)("TABLENAME") + "].ID"
                                                        Else
                                                            FSTR02 = " [" + dtCmd.Rows(J - 1)("TABLENAME") + "] INNER JOIN (" + FSTR02 + ") ON [" + dtCmd.Rows(I - 1)("TABLENAME") + "].ID = [" + dtCmd.Rows(J - 1)("TABLENAME") + "].ID"
                                                        End If
                                                    End If
                                                    dtCmd.Rows(J - 1)("YN") = True
                                                    FSTR2M = True
                                                End If
                                            End If
                                        Next
                                        If FSTR2M = False Then
                                            FormulaContent.Text += " [" + dtCmd.Rows(I - 1)("TABLENAME").ToString + "] ,"
                                        Else
                                            FormulaContent.Text += FSTR02 + " ,"
                                            FSTR02 = ""
                                            FSTR2Y = 0
                                        End If

                                    End If
                                Next
                                ' Removes the trailing comma after the last FROM entry.
                                FormulaContent.Text = Left(FormulaContent.Text, FormulaContent.Text.Length - 1)
                                Dim TXT As String = Replace((LB_FormulaWhere.Text), " ", "")
                                If LB_FormulaWhere.Text <> "" And TXT <> "" Then
                                    FormulaWhere.Text = " WHERE 1=1 AND " + LB_FormulaWhere.Text
                                Else
                                    FormulaWhere.Text = " WHERE 1=1 "
                                End If

                                FSTR0 = FormulaContent.Text
                                If FSTR2 <> " GROUP BY" Then
                                    If InStr(FSTR0, "合计(") > 0 Or InStr(FSTR0, "计数(") > 0 Or InStr(FSTR0, "平均(") > 0 _
                                   Or InStr(FSTR0, "最大值(") > 0 Or InStr(FSTR0, "最小值(") > 0 Then
                                        FormulaWhere.Text += FSTR2
                                    End If
                                    If InStr(FSTR0, "SUM(") > 0 Or InStr(FSTR0, "COUNT(") > 0 Or InStr(FSTR0, "AVG(") > 0 _
                                   Or InStr(FSTR0, "MAX(") > 0 Or InStr(FSTR0, "MIN(") > 0 Then
                                        FormulaWhere.Text += FSTR2
                                    End If
                                End If
                                If FSTR1 <> " ORDER BY" Then
                                    FormulaWhere.Text += FSTR1
                                End If
                            Else
                                C1MessageBox.Show(RES.ErrMsg, MsgT3 + "E4040", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Errors in this block are reported under E4041 and the function returns False.
                    C1MessageBox.Show(ex.Message, MsgT3 + "E4041", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    Return False
                End Try
            End If

            ' Type 6 builds a DELETE on the first ListHas item, with a FROM list drawn from both
            ' trees.
            If FormulaType6.IsChecked = True Then  'DELETE 语句
                Dim FSTR0 As String = ""
                If ListHas.Items.Count = 0 Then
                    C1MessageBox.Show("没有选择目的表！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Return False
                End If
                Dim FSTR4 As String = ""
                Dim FieldContent As String
                FSTR0 = "[" + ListHas.Items(0).CONTENT + "]"
                FieldContent = "DELETE " + FSTR0
                For I As Integer = 1 To TreeLocal.Items.Count
                    Dim Str As String = CType(TreeLocal.Items(I - 1), Object).HEADER.ToString
                    ' When the target's bracketed name matches a TreeLocal header, the statement
                    ' deletes through the alias #MDB. The TreeTable items below are then aliased
                    ' #MDB, #MDB2, #MDB3 and so on.
                    If InStr(FSTR0, "[" + Str + "]") > 0 Then
                        FieldContent = "DELETE #MDB"
                        FSTR4 = "#MDB"
                        Exit For
                    End If
                Next

                Dim FieldTxt As String = ""
                For I As Integer = 1 To TreeTable.Items.Count
                    Dim Str As String = TreeTable.Items(I - 1).Header.ToString
                    ' The item's own Uid is used below to rewrite the Uids of its children.
                    Dim Uid As String = TreeTable.Items(I - 1).Uid.ToString
                    If I = 1 Then
                        FieldTxt = Str
                        ' The first TreeTable item is always in FROM and is the ID anchor for
                        ' later TreeTable items.
                        If FSTR4 <> "" Then
                            FSTR3 += "[" + Str + "] AS " + FSTR4 + ","
                            Dim TreeNode As C1TreeViewItem = TreeTable.Items(I - 1)
                            For J As Integer = 1 To TreeNode.Items.Count
                                Dim TreeNode1 As UIElement = CType(TreeNode.Items(J - 1), C1TreeViewItem)
                                ' Changes the tree's child items in place: each child's Uid has
                                ' the parent's Uid text replaced by "[#MDB]", so the change
                                ' remains after this call returns.
                                TreeNode1.Uid = Replace(TreeNode1.Uid, Uid, "[" + FSTR4 + "]")
                            Next
                        Else
                            FSTR3 += "[" + Str + "],"
                        End If
                    Else
                        If InStr(FieldContent + SC_FormulaWhere.Text, "[" + Str + "].") > 0 Then
                            If FSTR4 <> "" Then
                                ' With aliasing, a third TreeTable item S3 referenced as "[S3]."
                                ' becomes "[S3] AS #MDB3" and adds " And [#MDB3].[ID] =
                                ' [#MDB].[ID]".
                                FSTR3 += "[" + Str + "] AS " + FSTR4 + I.ToString + ","
                                Dim TreeNode As C1TreeViewItem = TreeTable.Items(I - 1)
                                For J As Integer = 1 To TreeNode.Items.Count
                                    Dim TreeNode1 As UIElement = CType(TreeNode.Items(J - 1), C1TreeViewItem)
                                    TreeNode1.Uid = Replace(TreeNode1.Uid, Uid, "[" + FSTR4 + I.ToString + "]")
                                Next
                                FSTR += " And [" + FSTR4 + I.ToString + "].[ID] = [" + FSTR4 + "].[ID]"
                            Else
                                FSTR3 += "[" + Str + "],"
                                FSTR += " And [" + Str + "].[ID] = [" + FieldTxt + "].[ID]"
                            End If
                        End If
                    End If
                Next
                ' The first TreeLocal item is always added and becomes the anchor. Later TreeLocal
                ' items are added and joined to it only when referenced.
                For I As Integer = 1 To TreeLocal.Items.Count
                    Dim Str As String = TreeLocal.Items(I - 1).HEADER.ToString
                    If I = 1 Then
                        FieldTxt = Str
                        FSTR3 += "[" + Str + "],"
                    Else
                        If InStr(FieldContent + SC_FormulaWhere.Text, "[" + Str + "].") > 0 Then

                            FSTR3 += "[" + Str + "],"
                            FSTR += " And [" + Str + "].[ID] = [" + FieldTxt + "].[ID]"

                        End If
                    End If
                Next

                ' If both trees are empty, FSTR3 is still " FROM " and is trimmed to " FROM".
                FormulaContent.Text = FieldContent + Left(FSTR3, FSTR3.Length - 1)
                Dim TXT As String = Replace((SC_FormulaWhere.Text), " ", "")
                ' Without a user condition, the join terms in FSTR are not included.
                If SC_FormulaWhere.Text <> "" And TXT <> "" Then
                    FormulaWhere.Text = " WHERE 1=1 And (" + SC_FormulaWhere.Text + ")" + FSTR
                Else
                    FormulaWhere.Text = " WHERE 1=1 "
                End If
            End If

            ' Type 8 writes a Transfer command instead of SQL: the bracketed target, a "|"
            ' separator, then comma-separated "[target].[alias] = source" pairs.
            If FormulaType8.IsChecked = True Then  '移动
                If ListHas.Items.Count = 0 Then
                    C1MessageBox.Show("没有选择目的表， 不能生成SQL语句！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Return False
                End If
                Dim FieldContent As String
                FieldContent = "Transfer [" + ListHas.Items(0).Content + "]|"
                For I As Integer = 1 To HX.Rows.Count
                    If HX.Rows(I - 1)("SOURCEFIELD").ToString.Trim <> "" Then
                        FieldContent += "[" + ListHas.Items(0).CONTENT + "].[" + HX.Rows(I - 1)("FIELDALIAS").ToString.Trim + "] = " + HX.Rows(I - 1)("SOURCEFIELD").ToString.Trim + ", "
                    End If
                Next
                ' With no mapped field the text ends in "|" and is kept whole. Otherwise the last
                ' character, the space after the final comma, is cut.
                If Right(FieldContent, 1) = "|" Then
                    FormulaContent.Text = FieldContent
                Else
                    FormulaContent.Text = Left(FieldContent, FieldContent.Length - 1)
                End If
            End If

            ' MSG only controls the completion notice; types 3 and 4 return before reaching it.
            If MSG = True Then C1MessageBox.Show("生成SQL语句完毕！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Return True
        Catch ex As Exception
            ' Errors outside the type 5 FROM block end up here and are reported under E4051.
            C1MessageBox.Show(ex.Message, MsgT3 + "E4051", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return False
        End Try
    End Function

End Class
