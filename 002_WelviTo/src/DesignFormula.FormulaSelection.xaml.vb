' When a row is selected in the FormulaList grid, this handler copies that formula record into the
' editor controls of the DesignFormula user control. It first resets the editor fields to blank
' defaults. It then fills checkboxes, text boxes, numeric boxes and option buttons from named
' columns of the selected row's data item. The FORMULATYPE value, through the type option buttons
' it checks, decides which fill-table list, which where-clause box and which tab (FI1 to FI5) are
' used. The selected index is kept in the class field S. Any exception while loading is shown in a
' message box with code E4036.
Imports System.IO.IsolatedStorage
Imports System.Web
Imports System.Security.Cryptography
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports C1.WPF.Tiles
Imports C1.WPF.C1Chart
Imports C1.WPF.C1Chart.Extended
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Windows.Forms.ListBox
Imports System.Windows.Media.Animation
Imports C1.Silverlight.Schedule.Editor
Imports System.Data.Odbc
Imports Newtonsoft.Json
Imports Microsoft.Win32.SafeHandles
Imports C1.WPF.DataGrid.Summaries
Imports System.Windows.Threading

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Does nothing until Ds(0) holds data, and does nothing when SelectedIndex is -1, which is the
    ''' case when the grid has no selected row.
    ''' </summary>
    Private Sub FormulaList_SelectionChanged1(sender As Object, e As DataGridSelectionChangedEventArgs) Handles FormulaList.SelectionChanged
        If Ds(0) Is Nothing Then Return
        If FormulaList.SelectedIndex >= 0 Then
            Try
                SetYesNo(False)
                ' RF is the header TextBlock of C_ListSet. It is set to black here and turned red
                ' further down only when the row carries a non-empty LISTWC value, so the header
                ' colour shows whether list-window settings exist for this formula.
                Dim RF As Global.System.Windows.Controls.TextBlock = CType(CType(C_ListSet, Global.C1.WPF.C1HeaderedContentControl).Header, Global.System.Windows.Controls.TextBlock)
                '清空缓存
                RF.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 0, 0, 0))
                ' The index is read once, and every column read below goes through
                ' FormulaList.Rows(I).
                Dim I As Integer = FormulaList.SelectedIndex
                ' Controls are cleared first so that values from the previously selected row
                ' cannot remain. This matters for columns that are only copied when they are not
                ' Nothing, and for the four where-clause boxes, of which at most one is refilled
                ' for a given formula type.
                FormulaContent.Text = ""
                FormulaWhere.Text = ""
                TQ_FormulaWhere.Text = ""
                HX_FormulaWhere.Text = ""
                LB_FormulaWhere.Text = ""
                SC_FormulaWhere.Text = ""
                ButtonList.Text = ""
                T_Remark.Text = ""
                T_ColumnSort.Text = ""
                T_Top.Value = 0
                IsProcedure.IsChecked = False
                IsTP.IsChecked = False
                IsPC.IsChecked = False
                IsUL.IsChecked = False
                ' Clearing the selection here means that a type 1 formula whose FILLTABLE matches
                ' no item ends with nothing selected.
                T_FillTable.SelectedIndex = -1
                FillTable.IsChecked = False
                FillTable.IsChecked = False
                C_ONE.Tag = Nothing
                C_TWO.Tag = Nothing
                C_ONE_O.Tag = Nothing
                C_TWO_O.Tag = Nothing
                IsListSet.IsChecked = False
                IsListLoad.IsChecked = False
                VN.IsChecked = False
                VC.Text = ""
                VM.Text = ""
                IsEnable.Tag = ""
                '运行数据
                T_Name.Text = FormulaList.Rows(I).DataItem("FORMULANAME")
                T_Seq.Text = FormulaList.Rows(I).DataItem("SEQ")
                FormulaContent.Text = FormulaList.Rows(I).DataItem("FORMULACONTENT")
                ExecAdd.IsChecked = FormulaList.Rows(I).DataItem("EXECADD")
                ExecEdit.IsChecked = FormulaList.Rows(I).DataItem("EXECEDIT")
                ExecView.IsChecked = FormulaList.Rows(I).DataItem("EXECVIEW")
                ExecChange.IsChecked = FormulaList.Rows(I).DataItem("EXECCHANGE")
                ExecManage.IsChecked = FormulaList.Rows(I).DataItem("EXECMANAGE")
                ExecSave.IsChecked = FormulaList.Rows(I).DataItem("EXECSAVE")
                ExecDel.IsChecked = FormulaList.Rows(I).DataItem("EXECDEL")
                ExecSub.IsChecked = FormulaList.Rows(I).DataItem("EXECSUBMIT")
                ExecBack.IsChecked = FormulaList.Rows(I).DataItem("EXECBACK")
                DeleteRow.IsChecked = FormulaList.Rows(I).DataItem("DELETEROW")
                ButtonList.Text = FormulaList.Rows(I).DataItem("BUTTON")
                IsEnable.IsChecked = FormulaList.Rows(I).DataItem("ISENABLE")
                IsShare.IsChecked = FormulaList.Rows(I).DataItem("ISSHARE")
                IsClearAll.IsChecked = FormulaList.Rows(I).DataItem("ISCLEARALL")
                IsClearFill.IsChecked = FormulaList.Rows(I).DataItem("ISCLEARFILL")
                IsSQL.IsChecked = FormulaList.Rows(I).DataItem("ISSQL")
                IsFlow.IsChecked = FormulaList.Rows(I).DataItem("ISFLOW")
                IsProcedure.IsChecked = FormulaList.Rows(I).DataItem("ISPROCEDURE")
                IsTP.IsChecked = FormulaList.Rows(I).DataItem("ISTEMPTABLE")
                IsPC.IsChecked = FormulaList.Rows(I).DataItem("ISCLEARMATCH")
                IsUL.IsChecked = FormulaList.Rows(I).DataItem("ISUL")
                T_Top.Value = FormulaList.Rows(I).DataItem("ISTOP")
                IsGroup.IsChecked = FormulaList.Rows(I).DataItem("ISGROUP")
                MergeSingle.IsChecked = FormulaList.Rows(I).DataItem("ISMS")
                ISSingle.IsChecked = FormulaList.Rows(I).DataItem("ISSINGLE")
                VC.Text = FormulaList.Rows(I).DataItem("VC")
                VM.Text = FormulaList.Rows(I).DataItem("VM")
                VN.IsChecked = FormulaList.Rows(I).DataItem("VN")
                ' A missing FLOWNODES value calls SetNodes with an empty string and True; a
                ' present value is passed with False.
                If FormulaList.Rows(I).DataItem("FLOWNODES") IsNot Nothing Then
                    SetNodes(FormulaList.Rows(I).DataItem("FLOWNODES"), False)
                Else
                    SetNodes("", True)
                End If
                If FormulaList.Rows(I).DataItem("FORMULAWHERE") IsNot Nothing Then
                    FormulaWhere.Text = FormulaList.Rows(I).DataItem("FORMULAWHERE")
                End If
                ' Only the values 1 to 6 and 8 check a type button. For any other value this code
                ' checks no type button, and the sections below act on whichever type button is
                ' already checked.
                If FormulaList.Rows(I).DataItem("FORMULATYPE") = 1 Then FormulaType1.IsChecked = True
                If FormulaList.Rows(I).DataItem("FORMULATYPE") = 2 Then FormulaType2.IsChecked = True
                If FormulaList.Rows(I).DataItem("FORMULATYPE") = 3 Then FormulaType3.IsChecked = True
                If FormulaList.Rows(I).DataItem("FORMULATYPE") = 4 Then FormulaType4.IsChecked = True
                If FormulaList.Rows(I).DataItem("FORMULATYPE") = 5 Then FormulaType5.IsChecked = True
                If FormulaList.Rows(I).DataItem("FORMULATYPE") = 6 Then FormulaType6.IsChecked = True
                ' The captions of IsDistinct and IsProcedure are set on every selection because
                ' the previous row may have changed them. Types 8 and 5 share one IsProcedure
                ' caption, type 8 alone changes the IsDistinct caption, and every other type gets
                ' the default pair.
                If FormulaList.Rows(I).DataItem("FORMULATYPE") = 8 Then
                    FormulaType8.IsChecked = True
                    IsDistinct.Content = "验证填报权限"
                    IsProcedure.Content = "执行前选中按钮所在单元格"
                ElseIf FormulaList.Rows(I).DataItem("FORMULATYPE") = 5 Then
                    IsDistinct.Content = "重复数据只显示一次"
                    IsProcedure.Content = "执行前选中按钮所在单元格"
                Else
                    IsDistinct.Content = "重复数据只显示一次"
                    IsProcedure.Content = "按存储过程规则提取"
                End If
                '保存
                If FormulaList.Rows(I).DataItem("EXECSAVETYPE") = 0 Then ExecSave1.IsChecked = True
                If FormulaList.Rows(I).DataItem("EXECSAVETYPE") = 1 Then ExecSave2.IsChecked = True
                '选中填报
                If FormulaType1.IsChecked Then
                    For I9 As Integer = 1 To T_FillTable.Items.Count
                        If T_FillTable.Items.Item(I9 - 1).TAG = FormulaList.Rows(I).DataItem("FILLTABLE") Then
                            T_FillTable.Items.Item(I9 - 1).ISSELECTED = True
                            Exit For
                        End If
                    Next
                ElseIf FormulaType5.IsChecked Then
                    For I9 As Integer = 1 To T_FillListTable.Items.Count
                        If T_FillListTable.Items.Item(I9 - 1).TAG = FormulaList.Rows(I).DataItem("FILLTABLE") Then
                            T_FillListTable.Items.Item(I9 - 1).ISSELECTED = True
                            Exit For
                        End If
                    Next
                    ' LISTWC is expected as a width*height pair followed by pipe-separated flags.
                    ' For example, "800*600|True|False|True|False|True|True" sets T_ListW to 800
                    ' and T_ListH to 600, then sets IsListMax through IsListBS from parts 1 to 5
                    ' and IsListOK from part 6. IsListLoad stays False from the reset and
                    ' IsListAdd keeps its old value. A value with fewer than six parts, or without
                    ' a star, throws an index error that goes to the Catch.
                    If FormulaList.Rows(I).DataItem("LISTWC") IsNot Nothing Then
                        If FormulaList.Rows(I).DataItem("LISTWC") <> "" Then
                            Dim parts As String() = Split(FormulaList.Rows(I).DataItem("LISTWC"), "|")
                            Dim size As String() = Split(parts(0), "*")
                            T_ListW.Value = CInt(size(0))
                            T_ListH.Value = CInt(size(1))
                            IsListSet.IsChecked = True
                            IsListMax.IsChecked = parts(1)
                            IsListCancel.IsChecked = parts(2)
                            IsListAll.IsChecked = parts(3)
                            IsListIME.IsChecked = parts(4)
                            IsListBS.IsChecked = parts(5)
                            ' Parts 6 to 8 are optional, so a six-part string still loads and only
                            ' sets the flags it contains.
                            If parts.Length > 6 Then
                                IsListOK.IsChecked = parts(6)
                            End If
                            If parts.Length > 7 Then
                                IsListLoad.IsChecked = parts(7)
                            End If
                            If parts.Length > 8 Then
                                IsListAdd.IsChecked = parts(8)
                            End If
                            RF.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 0, 0))
                        End If

                    End If
                End If
                ' ISFILLDETAIL is interpreted by type. For type 1 it sets FillTable, for type 5 it
                ' sets FillListTable, and for type 6 it chooses between the R_DM and R_DR option
                ' buttons (True selects R_DM).
                If FormulaType1.IsChecked Then
                    FillTable.IsChecked = FormulaList.Rows(I).DataItem("ISFILLDETAIL")
                ElseIf FormulaType5.IsChecked Then
                    FillListTable.IsChecked = FormulaList.Rows(I).DataItem("ISFILLDETAIL")
                ElseIf FormulaType6.IsChecked Then
                    If FormulaList.Rows(I).DataItem("ISFILLDETAIL") Then
                        R_DM.IsChecked = True
                    Else
                        R_DR.IsChecked = True
                    End If
                End If
                IsDistinct.IsChecked = FormulaList.Rows(I).DataItem("ISDISTINCT")
                IsPreview.IsChecked = FormulaList.Rows(I).DataItem("ISPREVIEW")
                ' WHERESITE goes to the where box that belongs to the current type: TQ for type 1,
                ' HX for types 2 to 4, LB for type 5 and SC for type 6. Type 8 has no such box, so
                ' the value is not shown for it.
                If FormulaList.Rows(I).DataItem("WHERESITE") IsNot Nothing Then
                    If FormulaType1.IsChecked Then
                        TQ_FormulaWhere.Text = FormulaList.Rows(I).DataItem("WHERESITE")
                    End If
                    If FormulaType2.IsChecked Or FormulaType3.IsChecked Or FormulaType4.IsChecked Then
                        HX_FormulaWhere.Text = FormulaList.Rows(I).DataItem("WHERESITE")
                    End If

                    If FormulaType5.IsChecked Then
                        LB_FormulaWhere.Text = FormulaList.Rows(I).DataItem("WHERESITE")
                    End If

                    If FormulaType6.IsChecked Then
                        SC_FormulaWhere.Text = FormulaList.Rows(I).DataItem("WHERESITE")
                    End If
                End If

                ' S stores the selected index at class level so that other members of the class
                ' can use it.
                S = FormulaList.SelectedIndex

                ' Each type block shows and selects its own tab and collapses the other four. Type
                ' 1 uses FI1, type 5 uses FI2, types 2 to 4 use FI3, type 8 uses FI4 and type 6
                ' uses FI5. If no type button is checked, the tab visibility is left as it was.
                If FormulaType1.IsChecked Then
                    FI1.Visibility = Windows.Visibility.Visible
                    FI1.IsSelected = True
                    FI2.Visibility = Windows.Visibility.Collapsed
                    FI3.Visibility = Windows.Visibility.Collapsed
                    FI4.Visibility = Windows.Visibility.Collapsed
                    FI5.Visibility = Windows.Visibility.Collapsed
                End If
                If FormulaType5.IsChecked Then
                    FI2.Visibility = Windows.Visibility.Visible
                    FI2.IsSelected = True
                    FI1.Visibility = Windows.Visibility.Collapsed
                    FI3.Visibility = Windows.Visibility.Collapsed
                    FI4.Visibility = Windows.Visibility.Collapsed
                    FI5.Visibility = Windows.Visibility.Collapsed
                End If
                If FormulaType2.IsChecked Or FormulaType3.IsChecked Or FormulaType4.IsChecked Then
                    FI3.Visibility = Windows.Visibility.Visible
                    FI3.IsSelected = True
                    FI1.Visibility = Windows.Visibility.Collapsed
                    FI2.Visibility = Windows.Visibility.Collapsed
                    FI4.Visibility = Windows.Visibility.Collapsed
                    FI5.Visibility = Windows.Visibility.Collapsed
                End If
                If FormulaType6.IsChecked Then
                    FI5.Visibility = Windows.Visibility.Visible
                    FI5.IsSelected = True
                    FI1.Visibility = Windows.Visibility.Collapsed
                    FI2.Visibility = Windows.Visibility.Collapsed
                    FI3.Visibility = Windows.Visibility.Collapsed
                    FI4.Visibility = Windows.Visibility.Collapsed
                End If
                If FormulaType8.IsChecked Then
                    FI4.Visibility = Windows.Visibility.Visible
                    FI4.IsSelected = True
                    FI1.Visibility = Windows.Visibility.Collapsed
                    FI2.Visibility = Windows.Visibility.Collapsed
                    FI3.Visibility = Windows.Visibility.Collapsed
                    FI5.Visibility = Windows.Visibility.Collapsed
                End If
                ' FI0 is handled apart from the type tabs: it is visible exactly when IsSQL is
                ' checked, whatever the formula type.
                If IsSQL.IsChecked Then
                    FI0.Visibility = Windows.Visibility.Visible
                Else
                    FI0.Visibility = Windows.Visibility.Collapsed
                End If
                If FormulaList.Rows(I).DataItem("FORMULAREMARK") IsNot Nothing Then
                    T_Remark.Text = FormulaList.Rows(I).DataItem("FORMULAREMARK")
                End If
                If FormulaList.Rows(I).DataItem("COLUMNSORT") IsNot Nothing Then
                    T_ColumnSort.Text = FormulaList.Rows(I).DataItem("COLUMNSORT")
                End If

            Catch ex As Exception
                ' The message box caption joins MsgT3 with the code E4036, which identifies this
                ' handler as the source of the error.
                C1MessageBox.Show(ex.Message, MsgT3 & "E4036", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
        End If
    End Sub

End Class
