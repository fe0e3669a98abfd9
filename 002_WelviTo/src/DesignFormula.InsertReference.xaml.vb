' Turns a click on a node of the CTV tree into text placed into one of the formula editors of
' DesignFormula. The checked FormulaType option boxes choose the wording. The value of WW picks
' the target: FormulaContent, FormulaWhere, one of the prefixed FormulaWhere boxes, VC, or a row
' of TQ_FieldList, HX_FieldList, CD_FieldList or ListGrid. Each node's Tag picks whether its
' Header, its parent's Header or its Uid is used and how it is bracketed. Text normally goes in
' through a TextBox's SelectedText, so it replaces the current selection at the caret. The caret
' is then moved behind the insert and focus is returned. Grid targets either edit the live TextBox
' in the cell or write straight to the bound row, and most then step to the next row so that
' repeated clicks fill a column.
Imports System.Data.Wpf.Sqlite
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Windows.Controls
Partial Public Class DesignFormula
    Inherits UserControl


    ''' <summary>
    ''' Runs the whole insert for one click; sender is not read. Every branch reads CTV.SelectedItem
    ''' late-bound, so the node must expose IsExpanded, Tag, Header, Uid and ParentItem, and a node
    ''' lacking one of these fails at run time. The FormulaType blocks are separate If statements,
    ''' so each block whose box is checked runs in turn. The only early exit is the empty-ListGrid
    ''' message under FormulaType5.
    ''' </summary>
    Private Sub Presenter_MouseLeftButtonDown(sender As Object)
        ' Nothing happens without a selected node, and this check is also what guards every later
        ' read of Header, Tag and ParentItem.
        If CTV.SelectedItem IsNot Nothing Then
            ' The node is collapsed before anything is inserted. This runs for every selected node
            ' whatever the FormulaType or WW value, even when no branch below inserts anything.
            CTV.SelectedItem.IsExpanded = False
            ' In this block, child nodes (those with a ParentItem) are written out in full, while
            ' top-level nodes fall to the Else branch further down and only ever get a bracketed
            ' name.
            If FormulaType1.IsChecked = True Then '设置项公式简单录入
                ' A node with a parent supplies the qualifier for the S and L forms below, which
                ' read ParentItem.Header, so those two cases depend on this check.
                If CTV.SelectedItem.ParentItem IsNot Nothing Then
                    ' For the F1 target, the S form and the catch-all form end with As, and the L
                    ' form ends with a literal suffix, a comma and a line break. The other targets
                    ' in this block get the bare reference padded by spaces.
                    If WW = "F1" Then '对应计算时某数据表的某字段等于公式内容
                        If CTV.SelectedItem.Tag = "S" Then
                            ' Worked example: a node with Header Amount under a parent with Header
                            ' Orders and Tag S gives " [Orders].[Amount] As " at the caret.
                            FormulaContent.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] As "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            ' Tag L puts the literal 本报表. in front of the same two-part reference,
                            ' e.g. " 本报表.[Orders].[Amount]x填充不锁定, " followed by
                            ' Environment.NewLine, so the next insert lands on a fresh line.
                            FormulaContent.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "]x填充不锁定, " + Environment.NewLine
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            ' Tags Y and F insert the Header unbracketed. F differs only in having
                            ' no leading space, so it attaches directly to whatever comes before
                            ' the caret.
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            ' Tag H inserts the node's Uid instead of its Header, so for these
                            ' nodes the visible caption and the inserted text can differ.
                            FormulaContent.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            ' Any other Tag, including an unset one, gets the Header alone
                            ' followed by As, without the parent qualifier.
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " As "
                        End If
                        ' Setting SelectedText leaves the inserted text selected, so this
                        ' collapses the selection to a caret just after it. Without this step, the
                        ' next click would overwrite the text just inserted.
                        FormulaContent.Select(FormulaContent.SelectionStart + FormulaContent.SelectionLength, 0)
                        ' The click on the tree moved focus away, so focus is handed back to the
                        ' editor and typing can continue right after the insert.
                        FormulaContent.Focus()
                    ElseIf WW = "W1" Then
                        ' W1 uses the same Tag mapping as F1 but without the As and line-break
                        ' endings; each text added to FormulaWhere is a bare reference padded by
                        ' spaces.
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaWhere.Select(FormulaWhere.SelectionStart + FormulaWhere.SelectionLength, 0)
                        FormulaWhere.Focus()
                    ElseIf WW = "F2" Then '最常用公式-取常用
                        ' F2 targets the first column of the selected TQ_FieldList row. With no
                        ' selected item, nothing is inserted and the row does not advance.
                        If TQ_FieldList.SelectedItem IsNot Nothing Then
                            If TQ_FieldList.Selection.SelectedRows.Count > 0 Then
                                ' The editor is dug out of the first selected cell: its Presenter
                                ' must be a ContentControl whose Content is a StackPanel with a
                                ' TextBox as its first child. Any other layout makes these casts
                                ' throw.
                                Dim RX As TextBox = CType(DirectCast(TQ_FieldList.Selection.SelectedCells(0).Presenter, ContentControl).Content, StackPanel).Children(0)
                                If CTV.SelectedItem.Tag = "S" Then
                                    RX.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "L" Then
                                    RX.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "Y" Then
                                    RX.SelectedText = " " + CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "F" Then
                                    RX.SelectedText = CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "H" Then
                                    RX.SelectedText = CTV.SelectedItem.Uid + " "
                                ElseIf CTV.SelectedItem.Tag = "A" Then
                                    If TQ_FieldList.Selection.SelectedRows.Count > 0 Then
                                        With DirectCast(TQ_FieldList.Selection.SelectedRows(0).DataItem, DataRow)
                                            .Item(0) = " " + CTV.SelectedItem.Header + " "
                                            .Item(1) = "自动编号"
                                        End With
                                    End If
                                Else
                                    RX.SelectedText = " " + CTV.SelectedItem.Header + " "
                                End If
                                ' This also runs for Tag A, so the caret and focus still move to
                                ' the cell editor even though only the DataRow changed.
                                RX.Select(RX.SelectionStart + RX.SelectionLength, 0)
                                RX.Focus()
                            End If
                            ' Advances to the next row so that consecutive clicks fill consecutive
                            ' rows. With 5 rows and SelectedIndex 3, the test 5 > 4 moves to row
                            ' 4; on row 4, the test 5 > 5 fails and the last row stays selected.
                            ' This runs even when Selection.SelectedRows was empty.
                            If TQ_FieldList.Rows.Count > TQ_FieldList.SelectedIndex + 1 Then
                                TQ_FieldList.SelectedIndex = TQ_FieldList.SelectedIndex + 1
                            End If
                        End If
                    ElseIf WW = "W2" Then
                        ' W2 writes to TQ_FormulaWhere with the same spacing as the W1 case.
                        If CTV.SelectedItem.Tag = "S" Then
                            TQ_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            TQ_FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            TQ_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            TQ_FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            TQ_FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            TQ_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        TQ_FormulaWhere.Select(TQ_FormulaWhere.SelectionStart + TQ_FormulaWhere.SelectionLength, 0)
                        TQ_FormulaWhere.Focus()
                    ElseIf WW = "F6" Then '求和汇总-汇总计算条件框
                        ' F6 writes into VC with the same Tag mapping and padding as W1.
                        If CTV.SelectedItem.Tag = "S" Then
                            VC.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            VC.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            VC.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            VC.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            VC.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            VC.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        VC.Select(VC.SelectionStart + VC.SelectionLength, 0)
                        VC.Focus()
                    End If
                Else
                    ' For top-level nodes, Tags B, Y and F insert nothing here. Any other
                    ' top-level node is inserted as its bracketed Header, or as its bracketed Uid
                    ' for Tag H, with no parent qualifier.
                    If CTV.SelectedItem.Tag <> "B" And CTV.SelectedItem.Tag <> "Y" And CTV.SelectedItem.Tag <> "F" Then
                        If WW = "F1" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                FormulaContent.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                FormulaContent.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "W1" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "F2" AndAlso TQ_FieldList.SelectedItem IsNot Nothing Then
                            If CTV.SelectedItem.Tag = "H" Then
                                TQ_FieldList.SelectedItem.ITEM("SOURCEFIELD") = TQ_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                TQ_FieldList.SelectedItem.ITEM("SOURCEFIELD") = TQ_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "W2" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                TQ_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                TQ_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                            ' Among the top-level targets in this block, W2 and F6 collapse the
                            ' selection and refocus, while F1 and W1 insert without doing so.
                            TQ_FormulaWhere.Select(TQ_FormulaWhere.SelectionStart + TQ_FormulaWhere.SelectionLength, 0)
                            TQ_FormulaWhere.Focus()
                        ElseIf WW = "F6" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                VC.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                VC.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                            VC.Select(VC.SelectionStart + VC.SelectionLength, 0)
                            VC.Focus()
                        End If
                    End If
                End If
            End If
            ' In the FormulaType2 block, child nodes under F1 get an equals sign after an S
            ' reference and a trailing comma after an L reference. The grid target here is
            ' HX_FieldList under F4, with HX_FormulaWhere under W4.
            If FormulaType2.IsChecked = True Then '设置项公式详细录入
                If CTV.SelectedItem.ParentItem IsNot Nothing Then
                    If WW = "F1" Then '对应计算时某数据表的某字段等于公式内容
                        If CTV.SelectedItem.Tag = "S" Then
                            ' Example: parent Orders, node Amount, Tag S gives " [Orders].[Amount]
                            ' = ", while Tag L gives " 本报表.[Orders].[Amount] , " with no line
                            ' break, unlike the FormulaType1 L form.
                            FormulaContent.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] = "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaContent.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] , "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaContent.Select(FormulaContent.SelectionStart + FormulaContent.SelectionLength, 0)
                        FormulaContent.Focus()
                    ElseIf WW = "W1" Then
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaWhere.Select(FormulaWhere.SelectionStart + FormulaWhere.SelectionLength, 0)
                        FormulaWhere.Focus()
                    ElseIf WW = "F4" Then
                        ' F4 edits the TextBox in the first selected cell of HX_FieldList and
                        ' requires the same StackPanel layout as the F2 branch. There is no Tag A
                        ' case here, so an A node falls to the plain padded Header form.
                        If HX_FieldList.SelectedItem IsNot Nothing Then
                            If HX_FieldList.Selection.SelectedRows.Count > 0 Then
                                Dim RX As TextBox = CType(DirectCast(HX_FieldList.Selection.SelectedCells(0).Presenter, ContentControl).Content, StackPanel).Children(0)
                                If CTV.SelectedItem.Tag = "S" Then
                                    RX.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "L" Then
                                    RX.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "Y" Then
                                    RX.SelectedText = " " + CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "F" Then
                                    RX.SelectedText = CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "H" Then
                                    RX.SelectedText = CTV.SelectedItem.Uid + " "
                                Else
                                    RX.SelectedText = " " + CTV.SelectedItem.Header + " "
                                End If
                                RX.Select(RX.SelectionStart + RX.SelectionLength, 0)
                                RX.Focus()
                            End If
                            ' Uses the same row-advance rule as TQ_FieldList, stopping on the last
                            ' row.
                            If HX_FieldList.Rows.Count > HX_FieldList.SelectedIndex + 1 Then
                                HX_FieldList.SelectedIndex = HX_FieldList.SelectedIndex + 1
                            End If
                        End If
                    ElseIf WW = "W4" Then
                        If CTV.SelectedItem.Tag = "S" Then
                            HX_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            HX_FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            HX_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            HX_FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            HX_FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            HX_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        HX_FormulaWhere.Select(HX_FormulaWhere.SelectionStart + HX_FormulaWhere.SelectionLength, 0)
                        HX_FormulaWhere.Focus()
                    End If
                Else
                    ' Top-level nodes under FormulaType2 follow the FormulaType1 rules, with F4
                    ' appending to SOURCEFIELD of the HX_FieldList row in place of F2.
                    If CTV.SelectedItem.Tag <> "B" And CTV.SelectedItem.Tag <> "Y" And CTV.SelectedItem.Tag <> "F" Then
                        If WW = "F1" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                FormulaContent.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                FormulaContent.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "W1" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "F4" AndAlso HX_FieldList.SelectedItem IsNot Nothing Then
                            If CTV.SelectedItem.Tag = "H" Then
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "W4" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                HX_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                HX_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                            HX_FormulaWhere.Select(HX_FormulaWhere.SelectionStart + HX_FormulaWhere.SelectionLength, 0)
                            HX_FormulaWhere.Focus()
                        End If
                    End If
                End If
            End If
            ' One block serves both FormulaType3 and FormulaType4; if either is checked, the block
            ' runs once.
            If FormulaType3.IsChecked = True Or FormulaType4.IsChecked = True Then '设置项列表分组显示时的编号公式
                If CTV.SelectedItem.ParentItem IsNot Nothing Then
                    If WW = "F1" Then
                        '对应计算时某数据表的某字段等于公式内容
                        If CTV.SelectedItem.Tag = "S" Then
                            ' S references end in a comma so that several can be listed, and L
                            ' references also get a line break: compare " [Orders].[Amount], "
                            ' with " 本报表.[Orders].[Amount] , " plus Environment.NewLine.
                            FormulaContent.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "], "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaContent.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] , " + Environment.NewLine
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaContent.Select(FormulaContent.SelectionStart + FormulaContent.SelectionLength, 0)
                        FormulaContent.Focus()
                    ElseIf WW = "W1" Then
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaWhere.Select(FormulaWhere.SelectionStart + FormulaWhere.SelectionLength, 0)
                        FormulaWhere.Focus()
                    ElseIf WW = "F4" AndAlso HX_FieldList.SelectedIndex >= 0 Then
                        ' ss is reused after the insert to decide whether to advance the row, so
                        ' it is taken before SelectedIndex can change.
                        Dim ss As C1.WPF.DataGrid.DataGridCell = HX_FieldList(HX_FieldList.SelectedIndex, 0)
                        If ss.Presenter IsNot Nothing Then
                            ' If the cell's content type name is exactly
                            ' System.Windows.Controls.TextBlock, nothing is inserted, though the
                            ' row can still advance below. Any other content is expected to lead
                            ' to a TextBox.
                            If DirectCast(ss.Presenter, ContentControl).Content.GetType().ToString() <> "System.Windows.Controls.TextBlock" Then
                                Dim bj As TextBox
                                ' Where the editor sits depends on the content's Tag. With no Tag,
                                ' the TextBox is read from the content's Header; otherwise it is
                                ' the first child of the content's inner Content. Both reads are
                                ' late-bound and throw if the shape differs.
                                If DirectCast(ss.Presenter, ContentControl).Content.Tag Is Nothing Then
                                    bj = DirectCast(ss.Presenter, ContentControl).Content.Header
                                Else
                                    bj = DirectCast(ss.Presenter, ContentControl).Content.Content.Children(0)
                                End If
                                ' GIX2 records which HX_FieldList row was being edited at the
                                ' moment of the insert.
                                GIX2 = HX_FieldList.SelectedIndex
                                If CTV.SelectedItem.Tag = "S" Then
                                    bj.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "L" Then
                                    bj.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "Y" Then
                                    bj.SelectedText = " " + CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "F" Then
                                    bj.SelectedText = CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "H" Then
                                    bj.SelectedText = CTV.SelectedItem.Uid + " "
                                Else
                                    bj.SelectedText = " " + CTV.SelectedItem.Header + " "
                                End If
                                bj.Select(bj.SelectionStart + bj.SelectionLength, 0)
                                bj.Focus()
                            End If
                        Else
                            ' With no Presenter there is no editor to write into, so the reference
                            ' is appended to the item's SOURCEFIELD using the same Tag mapping as
                            ' the TextBox path. For example, an empty value plus Tag S
                            ' Orders/Amount gives " [Orders].[Amount] ".
                            If CTV.SelectedItem.Tag = "S" Then
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " [" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "] "
                            ElseIf CTV.SelectedItem.Tag = "L" Then
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "] "
                            ElseIf CTV.SelectedItem.Tag = "Y" Then
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " " + CTV.SelectedItem.Header + " "
                            ElseIf CTV.SelectedItem.Tag = "F" Then
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + CTV.SelectedItem.Header + " "
                            ElseIf CTV.SelectedItem.Tag = "H" Then
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + CTV.SelectedItem.Uid + " "
                            Else
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " " + CTV.SelectedItem.Header + " "
                            End If
                        End If
                        ' Row advance here moves on when the cell had no Presenter or its content
                        ' has no Tag, but stays on the row when the editor was reached through a
                        ' tagged content, so repeated clicks keep adding to the same cell.
                        If HX_FieldList.Rows.Count > HX_FieldList.SelectedIndex + 1 Then
                            If ss.Presenter Is Nothing Then
                                HX_FieldList.SelectedIndex = HX_FieldList.SelectedIndex + 1
                            ElseIf DirectCast(ss.Presenter, ContentControl).Content.Tag Is Nothing Then
                                HX_FieldList.SelectedIndex = HX_FieldList.SelectedIndex + 1
                            End If
                        End If
                    ElseIf WW = "W4" Then
                        If CTV.SelectedItem.Tag = "S" Then
                            HX_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            HX_FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            HX_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            HX_FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            HX_FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            HX_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        HX_FormulaWhere.Select(HX_FormulaWhere.SelectionStart + HX_FormulaWhere.SelectionLength, 0)
                        HX_FormulaWhere.Focus()
                    End If
                Else
                    ' Top-level nodes under FormulaType3/4 follow the same rules as under
                    ' FormulaType2.
                    If CTV.SelectedItem.Tag <> "B" And CTV.SelectedItem.Tag <> "Y" And CTV.SelectedItem.Tag <> "F" Then
                        If WW = "F1" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                FormulaContent.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                FormulaContent.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "W1" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "F4" AndAlso HX_FieldList.SelectedItem IsNot Nothing Then
                            If CTV.SelectedItem.Tag = "H" Then
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") = HX_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "W4" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                HX_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                HX_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                            HX_FormulaWhere.Select(HX_FormulaWhere.SelectionStart + HX_FormulaWhere.SelectionLength, 0)
                            HX_FormulaWhere.Focus()
                        End If
                    End If
                End If
            End If
            ' FormulaType5 has no branch for top-level nodes, so clicking one inserts nothing. Its
            ' targets are ListGrid under F3, FormulaWhere under W1, LB_FormulaWhere under W3 and
            ' FormulaContent under F1.
            If FormulaType5.IsChecked = True Then '设置项-序号编号设置
                If CTV.SelectedItem.ParentItem IsNot Nothing Then
                    If WW = "F3" Then
                        ' With no selected ListGrid row, a message box is shown and the Sub exits.
                        ' This also skips the FormulaType6 and FormulaType8 blocks below, even if
                        ' they are checked.
                        If ListGrid.SelectedItem Is Nothing Then
                            C1MessageBox.Show("请选择需要填充的列表行！", "提示！", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                            Exit Sub
                        Else
                            ' Cell 0 of the selected row is fetched once and reused by every Tag
                            ' case and by the row-advance test at the end.
                            Dim ss As C1.WPF.DataGrid.DataGridCell = ListGrid(ListGrid.SelectedIndex, 0)
                            ' Tags S and H fill the row's source: into the live cell editor when
                            ' one exists, otherwise into the SOURCE column. Either way,
                            ' SOURCEALIAS and FILLFIELD are then set below. Unlike the formula
                            ' boxes, these inserts carry no padding spaces.
                            If CTV.SelectedItem.Tag = "S" Or CTV.SelectedItem.Tag = "H" Then
                                If ss.Presenter IsNot Nothing Then
                                    Dim bj As TextBox
                                    ' Uses the same TextBlock test and Tag-based editor lookup as
                                    ' the FormulaType3/4 F4 branch, except that TextBlock content
                                    ' sends the value to SOURCE.
                                    If DirectCast(ss.Presenter, ContentControl).Content.GetType().ToString() <> "System.Windows.Controls.TextBlock" Then
                                        If DirectCast(ss.Presenter, ContentControl).Content.Tag Is Nothing Then
                                            bj = DirectCast(ss.Presenter, ContentControl).Content.Header
                                        Else
                                            bj = DirectCast(ss.Presenter, ContentControl).Content.Content.Children(0)
                                        End If
                                        '找到选中行的geshi，对其单元赋值
                                        GIX2 = ListGrid.SelectedIndex()
                                        ' Example: Tag H inserts the Uid alone, and Tag S with
                                        ' parent Orders and node Amount inserts exactly
                                        ' "[Orders].[Amount]".
                                        If CTV.SelectedItem.Tag = "H" Then
                                            bj.SelectedText = CTV.SelectedItem.Uid
                                        Else
                                            bj.SelectedText = "[" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "]"
                                        End If
                                        bj.Select(bj.SelectionStart + bj.SelectionLength, 0)
                                        bj.Focus()
                                    Else '无此行插入指定单元格，只为填充整行
                                        If CTV.SelectedItem.Tag = "H" Then
                                            ListGrid.SelectedItem.ITEM("SOURCE") = CTV.SelectedItem.Uid
                                        Else
                                            ListGrid.SelectedItem.ITEM("SOURCE") = "[" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "]"
                                        End If
                                    End If
                                Else
                                    ' With no Presenter, the value goes straight into SOURCE,
                                    ' replacing any earlier value rather than appending to it.
                                    If CTV.SelectedItem.Tag = "H" Then
                                        ListGrid.SelectedItem.ITEM("SOURCE") = CTV.SelectedItem.Uid
                                    Else
                                        ListGrid.SelectedItem.ITEM("SOURCE") = "[" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "]"
                                    End If
                                End If
                                ' The alias is the node's own Header unless that Header contains
                                ' an opening parenthesis, in which case the parent's Header is
                                ' used. InStr returns 0 when "(" is absent, so Amount gives
                                ' Amount, while Amount(kg) gives the parent's Header.
                                If InStr(CTV.SelectedItem.Header, "(") = 0 Then
                                    ListGrid.SelectedItem.ITEM("SOURCEALIAS") = CTV.SelectedItem.Header
                                Else
                                    ListGrid.SelectedItem.ITEM("SOURCEALIAS") = CTV.SelectedItem.ParentItem.Header
                                End If
                                ' An empty FILLFIELD gets the placeholder 无, so an S or H click
                                ' never leaves it blank; a non-empty value is kept.
                                If ListGrid.SelectedItem.ITEM("FILLFIELD") = "" Then
                                    ListGrid.SelectedItem.ITEM("FILLFIELD") = "无"
                                End If
                            ElseIf CTV.SelectedItem.Tag = "L" Then
                                ' Tag L overwrites FILLFIELD with "本报表.[Parent].[Node]" instead of
                                ' touching SOURCE, and SOURCE and SOURCEALIAS keep their values.
                                ListGrid.SelectedItem.ITEM("FILLFIELD") = "本报表.[" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "]"
                            Else
                                ' Any other Tag inserts the bare Header: into the editor when the
                                ' cell has a non-TextBlock Presenter, otherwise into SOURCE.
                                ' AndAlso keeps the cast from running when Presenter is Nothing.
                                If ss.Presenter IsNot Nothing AndAlso DirectCast(ss.Presenter, ContentControl).Content.GetType().ToString() <> "System.Windows.Controls.TextBlock" Then
                                    Dim bj As TextBox
                                    If DirectCast(ss.Presenter, ContentControl).Content.Tag Is Nothing Then
                                        bj = DirectCast(ss.Presenter, ContentControl).Content.Header
                                    Else
                                        bj = DirectCast(ss.Presenter, ContentControl).Content.Content.Children(0)
                                    End If
                                    bj.SelectedText = CTV.SelectedItem.Header
                                    bj.Select(bj.SelectionStart + bj.SelectionLength, 0)
                                    bj.Focus()
                                Else
                                    ListGrid.SelectedItem.ITEM("SOURCE") = "" + CTV.SelectedItem.Header + ""
                                End If
                            End If
                            ' Uses the same advance rule as FormulaType3/4: content with a Tag
                            ' keeps the selection on the current row, and the last row is never
                            ' passed.
                            If ListGrid.Rows.Count > ListGrid.SelectedIndex + 1 Then
                                If ss.Presenter Is Nothing Then
                                    ListGrid.SelectedIndex = ListGrid.SelectedIndex + 1
                                ElseIf DirectCast(ss.Presenter, ContentControl).Content.Tag Is Nothing Then
                                    ListGrid.SelectedIndex = ListGrid.SelectedIndex + 1
                                End If
                            End If
                        End If
                    ElseIf WW = "W1" Then
                        ' W1 and W3 under FormulaType5 have no Y or F cases, so those nodes fall
                        ' to the padded Header form. Tag H is padded with spaces on both sides
                        ' here.
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Uid + " "
                        Else
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaWhere.Select(FormulaWhere.SelectionStart + FormulaWhere.SelectionLength, 0)
                        FormulaWhere.Focus()
                    ElseIf WW = "W3" Then
                        If CTV.SelectedItem.Tag = "S" Then
                            LB_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            LB_FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            LB_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Uid + " "
                        Else
                            LB_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        LB_FormulaWhere.Select(LB_FormulaWhere.SelectionStart + LB_FormulaWhere.SelectionLength, 0)
                        LB_FormulaWhere.Focus()
                    ElseIf WW = "F1" Then
                        ' F1 under FormulaType5 gives the same text as the FormulaType1 F1 forms,
                        ' including As and the L line break.
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaContent.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] As "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaContent.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "]x填充不锁定, " + Environment.NewLine
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " As "
                        End If
                        FormulaContent.Select(FormulaContent.SelectionStart + FormulaContent.SelectionLength, 0)
                        FormulaContent.Focus()
                    End If
                End If
            End If
            ' In the FormulaType6 block, the F1 forms match FormulaType2 (equals sign after S,
            ' comma after L), and the extra target is SC_FormulaWhere under W5.
            If FormulaType6.IsChecked = True Then '设置项公式汇总公式
                If CTV.SelectedItem.ParentItem IsNot Nothing Then
                    If WW = "F1" Then '对应计算时某数据表的某字段等于公式内容
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaContent.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] = "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaContent.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] , "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaContent.Select(FormulaContent.SelectionStart + FormulaContent.SelectionLength, 0)
                        FormulaContent.Focus()
                    ElseIf WW = "W1" Then
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaWhere.Select(FormulaWhere.SelectionStart + FormulaWhere.SelectionLength, 0)
                        FormulaWhere.Focus()
                    ElseIf WW = "W5" Then
                        ' W5 uses the same padded forms as W1.
                        If CTV.SelectedItem.Tag = "S" Then
                            SC_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            SC_FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            SC_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            SC_FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            SC_FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            SC_FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        SC_FormulaWhere.Select(SC_FormulaWhere.SelectionStart + SC_FormulaWhere.SelectionLength, 0)
                        SC_FormulaWhere.Focus()
                    End If
                Else
                    ' Only F1, W1 and W5 are handled here for top-level nodes, and only W5 moves
                    ' the caret and refocuses afterwards.
                    If CTV.SelectedItem.Tag <> "B" And CTV.SelectedItem.Tag <> "Y" And CTV.SelectedItem.Tag <> "F" Then
                        If WW = "F1" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                FormulaContent.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                FormulaContent.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "W1" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                        ElseIf WW = "W5" Then
                            If CTV.SelectedItem.Tag = "H" Then
                                SC_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Uid + "] "
                            Else
                                SC_FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                            End If
                            SC_FormulaWhere.Select(SC_FormulaWhere.SelectionStart + SC_FormulaWhere.SelectionLength, 0)
                            SC_FormulaWhere.Focus()
                        End If
                    End If
                End If
            End If
            ' In the FormulaType8 block, the F1 forms match FormulaType3/4, W1 and F6 match the
            ' other blocks, and F5 fills CD_FieldList.
            If FormulaType8.IsChecked = True Then '设置项公式-多列组合时的标题公式
                If CTV.SelectedItem.ParentItem IsNot Nothing Then
                    If WW = "F1" Then '对应计算时某数据表的某字段等于公式内容
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaContent.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "], "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaContent.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] , " + Environment.NewLine
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaContent.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaContent.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaContent.Select(FormulaContent.SelectionStart + FormulaContent.SelectionLength, 0)
                        FormulaContent.Focus()
                    ElseIf WW = "W1" Then
                        If CTV.SelectedItem.Tag = "S" Then
                            FormulaWhere.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            FormulaWhere.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            FormulaWhere.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            FormulaWhere.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        FormulaWhere.Select(FormulaWhere.SelectionStart + FormulaWhere.SelectionLength, 0)
                        FormulaWhere.Focus()
                    ElseIf WW = "F5" AndAlso CD_FieldList.SelectedIndex >= 0 Then
                        Dim ss As C1.WPF.DataGrid.DataGridCell = CD_FieldList(CD_FieldList.SelectedIndex, 0)
                        If ss.Presenter IsNot Nothing Then
                            If DirectCast(ss.Presenter, ContentControl).Content.GetType().ToString() <> "System.Windows.Controls.TextBlock" Then
                                ' The content is assigned straight to a TextBox variable, so
                                ' content that is neither a TextBlock nor a TextBox fails this
                                ' conversion.
                                Dim bj As TextBox = DirectCast(ss.Presenter, ContentControl).Content
                                If CTV.SelectedItem.Tag = "S" Then
                                    bj.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "L" Then
                                    bj.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "Y" Then
                                    bj.SelectedText = " " + CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "F" Then
                                    bj.SelectedText = CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "H" Then
                                    bj.SelectedText = CTV.SelectedItem.Uid + " "
                                Else
                                    bj.SelectedText = " " + CTV.SelectedItem.Header + " "
                                End If
                                bj.Select(bj.SelectionStart + bj.SelectionLength, 0)
                                bj.Focus()
                            Else
                                ' A TextBlock cell gets the reference written into SOURCEFIELD,
                                ' replacing its value rather than appending; for example, Tag S
                                ' gives " [Orders].[Amount] ".
                                If CTV.SelectedItem.Tag = "S" Then
                                    CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = " [" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "L" Then
                                    CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "] "
                                ElseIf CTV.SelectedItem.Tag = "Y" Then
                                    CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = " " + CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "F" Then
                                    CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = CTV.SelectedItem.Header + " "
                                ElseIf CTV.SelectedItem.Tag = "H" Then
                                    CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = CTV.SelectedItem.Uid + " "
                                Else
                                    CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = " " + CTV.SelectedItem.Header + " "
                                End If
                            End If
                        Else
                            ' With no Presenter, the same replacing write into SOURCEFIELD is used
                            ' as in the TextBlock case.
                            If CTV.SelectedItem.Tag = "S" Then
                                CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = " [" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "] "
                            ElseIf CTV.SelectedItem.Tag = "L" Then
                                CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "].[" + CTV.SelectedItem.Header + "] "
                            ElseIf CTV.SelectedItem.Tag = "Y" Then
                                CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = " " + CTV.SelectedItem.Header + " "
                            ElseIf CTV.SelectedItem.Tag = "F" Then
                                CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = CTV.SelectedItem.Header + " "
                            ElseIf CTV.SelectedItem.Tag = "H" Then
                                CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = CTV.SelectedItem.Uid + " "
                            Else
                                CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = " " + CTV.SelectedItem.Header + " "
                            End If
                        End If
                        ' CD_FieldList advances whenever a next row exists, whichever path wrote
                        ' the value, so each click fills one row and then moves on.
                        If CD_FieldList.Rows.Count > CD_FieldList.SelectedIndex + 1 Then
                            CD_FieldList.SelectedIndex = CD_FieldList.SelectedIndex + 1
                        End If
                    ElseIf WW = "F6" Then
                        If CTV.SelectedItem.Tag = "S" Then
                            VC.SelectedText = " [" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "L" Then
                            VC.SelectedText = " 本报表.[" + CTV.SelectedItem.ParentItem.Header + "]." + "[" + CTV.SelectedItem.Header + "] "
                        ElseIf CTV.SelectedItem.Tag = "Y" Then
                            VC.SelectedText = " " + CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "F" Then
                            VC.SelectedText = CTV.SelectedItem.Header + " "
                        ElseIf CTV.SelectedItem.Tag = "H" Then
                            VC.SelectedText = CTV.SelectedItem.Uid + " "
                        Else
                            VC.SelectedText = " " + CTV.SelectedItem.Header + " "
                        End If
                        VC.Select(VC.SelectionStart + VC.SelectionLength, 0)
                        VC.Focus()
                    End If
                Else
                    ' Top-level nodes under FormulaType8 always use the bracketed Header, even for
                    ' Tag H, and none of these targets moves the caret or refocuses.
                    If CTV.SelectedItem.Tag <> "B" And CTV.SelectedItem.Tag <> "Y" And CTV.SelectedItem.Tag <> "F" Then
                        If WW = "F1" Then
                            FormulaContent.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                        ElseIf WW = "W1" Then
                            FormulaWhere.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                        ElseIf WW = "F5" AndAlso CD_FieldList.SelectedItem IsNot Nothing Then
                            ' Unlike the child-node F5 path, this appends to SOURCEFIELD, e.g. "
                            ' [A] " plus Header B gives " [A]  [B] ", and the row does not
                            ' advance.
                            CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") = CD_FieldList.SelectedItem.ITEM("SOURCEFIELD") + " [" + CTV.SelectedItem.Header + "] "
                        ElseIf WW = "F6" Then
                            VC.SelectedText = " [" + CTV.SelectedItem.Header + "] "
                        End If
                    End If
                End If
            End If
        End If
    End Sub

End Class
