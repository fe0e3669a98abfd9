' Reconfigures the formula design panel for one action type. FillSet takes a type code and, for
' that code, enables or disables the action check boxes and option controls, and clears the
' checked state of options the type cannot use. It also relabels shared controls and headers, and
' shows and selects exactly one of the FI1 to FI5 items. A first step, keyed on the shared VerID
' value, collapses IsProcedure, IsTP and FI6 for VerID 1, 2 or 4 before any type block runs. Codes
' 1 to 6 and 8 have blocks, and any other code changes nothing past that VerID step. A block sets
' only the controls it names, so any control it leaves alone keeps the state from earlier calls.
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports Newtonsoft.Json.Linq
Imports C1.C1Excel
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports SpreadsheetGear
Imports System.Windows.Controls.Primitives
Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Type is matched by separate If blocks, not ElseIf, but a value can equal only one code, so
    ''' at most one block runs. Example: FillSet(5) with VerID 3 shows B_AddList and B_DelList,
    ''' selects FI2, and collapses FI1, FI3, FI4, FI5 and FI6.
    ''' </summary>
    Private Sub FillSet(ByVal Type As Integer)
        ' This runs before the type blocks, so a later assignment can override it, and the type 8
        ' block sets IsProcedure back to Visible even for VerID 1, 2 or 4. FI6 is only ever made
        ' visible inside an If VerID = 3 test, so for these versions it stays collapsed.
        If VerID = 1 OrElse VerID = 2 OrElse VerID = 4 Then
            IsProcedure.Visibility = System.Windows.Visibility.Collapsed
            IsTP.Visibility = System.Windows.Visibility.Collapsed
            FI6.Visibility = System.Windows.Visibility.Collapsed
        End If

        ' Type 1 is the only block that enables IsPC, IsUL, IsTP, T_ColumnSort, DeleteRow,
        ' IsPreview, IsClearAll and IsClearFill. It enables them without setting IsChecked, so
        ' earlier choices on those controls are kept. FillTable and T_FillListTable are not
        ' touched here.
        If Type = 1 Then '查询数据按钮
            ExecAdd.IsEnabled = True
            ExecEdit.IsEnabled = True
            ExecView.IsEnabled = True
            ExecChange.IsEnabled = True
            ExecSave.IsEnabled = True  '执行存储过程
            ' ExecSave1 is checked and then locked, so the user cannot switch away from it in this
            ' type. Only types 3 and 4 unlock ExecSave1 and ExecSave2.
            ExecSave1.IsEnabled = False
            ExecSave1.IsChecked = True
            ExecSave2.IsEnabled = False
            ExecDel.IsEnabled = False
            ExecDel.IsChecked = False
            ExecSub.IsEnabled = True
            ExecBack.IsChecked = False
            ExecBack.IsEnabled = False
            FormulaContent.IsEnabled = True
            ExecManage.IsEnabled = True
            ButtonList.IsEnabled = True
            DeleteRow.IsEnabled = True
            T_FillTable.IsEnabled = True
            IsDistinct.IsEnabled = True
            IsPreview.IsEnabled = True
            IsClearAll.IsEnabled = True
            IsClearFill.IsEnabled = True
            ' Every block except type 5 disables FillListTable, MergeSingle and ISSingle.
            FillListTable.IsEnabled = False
            MergeSingle.IsEnabled = False
            ISSingle.IsEnabled = False
            T_ColumnSort.IsEnabled = True
            IsProcedure.IsEnabled = True
            IsTP.IsEnabled = True
            IsPC.IsEnabled = True
            IsUL.IsEnabled = True
            T_Top.IsEnabled = True
            IsGroup.IsEnabled = True
            ' Every block resets the IsDistinct and IsProcedure captions because types 5 and 8
            ' give these same controls other captions. Without the reset, a caption from a
            ' previous type would remain.
            IsDistinct.Content = "重复数据只显示一次"
            IsProcedure.Content = "按存储过程规则提取"
            IsListSet.IsChecked = False
            TabItem1.Header = "筛选并填充"
            ' TabItem4 and TVI1 always receive the same header. Only types 1 and 5 name the table
            ' the source table, and every other type names it the destination table.
            TabItem4.Header = "来源表"
            TVI1.Header = "来源表"
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed

            ' Each type selects and shows exactly one FI item: FI1 here, FI3 for types 2 to 4, FI2
            ' for type 5, FI5 for type 6 and FI4 for type 8.
            FI1.IsSelected = True
            FI1.Visibility = System.Windows.Visibility.Visible
            FI2.Visibility = System.Windows.Visibility.Collapsed
            FI3.Visibility = System.Windows.Visibility.Collapsed
            FI4.Visibility = System.Windows.Visibility.Collapsed
            FI5.Visibility = System.Windows.Visibility.Collapsed
            ' FI6 is shown next to FI1 only when VerID is 3. Type 8 does the same, and every other
            ' type collapses FI6 under the same test.
            If VerID = 3 Then
                FI6.Visibility = System.Windows.Visibility.Visible
            End If
        End If
        ' Type 2 disables and unchecks the Add, Edit, View and Change actions and the fill, clear,
        ' distinct, preview, grouping and PC/UL options. Clearing IsChecked together with
        ' IsEnabled keeps a disabled option from staying checked from a previous type. Unlike type
        ' 6, type 2 keeps ExecManage and ButtonList enabled.
        If Type = 2 Then '录入数据按钮
            ExecAdd.IsEnabled = False
            ExecAdd.IsChecked = False
            ExecEdit.IsEnabled = False
            ExecEdit.IsChecked = False
            ExecView.IsEnabled = False
            ExecView.IsChecked = False
            ExecChange.IsEnabled = False
            ExecChange.IsChecked = False
            ExecSave.IsEnabled = True
            ExecSave1.IsChecked = True
            ExecSave1.IsEnabled = False
            ExecSave2.IsEnabled = False
            ' ExecDel is enabled only in types 2 and 6. ExecBack is enabled in types 2, 3, 4 and
            ' 6.
            ExecDel.IsEnabled = True
            ExecSub.IsEnabled = True
            ExecBack.IsEnabled = True
            FormulaContent.IsEnabled = True
            ExecManage.IsEnabled = True
            ButtonList.IsEnabled = True
            DeleteRow.IsEnabled = False
            DeleteRow.IsChecked = False
            FillTable.IsEnabled = False
            FillTable.IsChecked = False
            T_FillTable.IsEnabled = False
            IsClearAll.IsEnabled = False
            IsClearFill.IsEnabled = False
            IsClearAll.IsChecked = False
            IsClearFill.IsChecked = False
            IsDistinct.IsEnabled = False
            IsDistinct.IsChecked = False
            IsPreview.IsEnabled = False
            IsPreview.IsChecked = False
            FillListTable.IsEnabled = False
            MergeSingle.IsEnabled = False
            ISSingle.IsEnabled = False
            T_FillListTable.IsEnabled = False
            T_ColumnSort.IsEnabled = False
            IsProcedure.IsEnabled = False
            IsTP.IsEnabled = False
            IsPC.IsChecked = False
            IsPC.IsEnabled = False
            IsUL.IsChecked = False
            IsUL.IsEnabled = False
            T_Top.IsEnabled = False
            IsGroup.IsEnabled = False
            IsGroup.IsChecked = False
            IsDistinct.Content = "重复数据只显示一次"
            IsProcedure.Content = "按存储过程规则提取"
            IsListSet.IsChecked = False
            TabItem1.Header = "筛选并填充"
            TabItem4.Header = "目的表"
            TVI1.Header = "目的表"
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed

            FI3.IsSelected = True
            FI3.Visibility = System.Windows.Visibility.Visible
            FI1.Visibility = System.Windows.Visibility.Collapsed
            FI2.Visibility = System.Windows.Visibility.Collapsed
            FI4.Visibility = System.Windows.Visibility.Collapsed
            FI5.Visibility = System.Windows.Visibility.Collapsed
            If VerID = 3 Then
                FI6.Visibility = System.Windows.Visibility.Collapsed
            End If
        End If
        ' Types 3 and 4 differ from type 2 in two ways. They unlock ExecSave1 and ExecSave2
        ' without checking either, so whichever was checked before stays checked. They also
        ' disable ExecDel, ExecManage and ButtonList.
        If Type = 3 Then '修改数据    
            ExecAdd.IsEnabled = False
            ExecAdd.IsChecked = False
            ExecEdit.IsEnabled = False
            ExecEdit.IsChecked = False
            ExecView.IsEnabled = False
            ExecView.IsChecked = False
            ExecChange.IsEnabled = False
            ExecChange.IsChecked = False
            ExecSave.IsEnabled = True
            ExecSave1.IsEnabled = True
            ExecSave2.IsEnabled = True
            ExecDel.IsEnabled = False
            ExecSub.IsEnabled = True
            ExecBack.IsEnabled = True
            FormulaContent.IsEnabled = True
            ExecManage.IsEnabled = False
            ButtonList.IsEnabled = False
            DeleteRow.IsEnabled = False
            DeleteRow.IsChecked = False
            FillTable.IsEnabled = False
            FillTable.IsChecked = False
            T_FillTable.IsEnabled = False
            IsClearAll.IsEnabled = False
            IsClearFill.IsEnabled = False
            IsClearAll.IsChecked = False
            IsClearFill.IsChecked = False
            IsDistinct.IsEnabled = False
            IsDistinct.IsChecked = False
            IsPreview.IsEnabled = False
            IsPreview.IsChecked = False
            FillListTable.IsEnabled = False
            MergeSingle.IsEnabled = False
            ISSingle.IsEnabled = False
            T_FillListTable.IsEnabled = False
            T_ColumnSort.IsEnabled = False
            IsProcedure.IsEnabled = False
            IsTP.IsEnabled = False
            IsPC.IsChecked = False
            IsPC.IsEnabled = False
            IsUL.IsChecked = False
            IsUL.IsEnabled = False
            T_Top.IsEnabled = False
            IsGroup.IsEnabled = False
            IsGroup.IsChecked = False
            IsDistinct.Content = "重复数据只显示一次"
            IsProcedure.Content = "按存储过程规则提取"
            IsListSet.IsChecked = False
            TabItem1.Header = "筛选并填充"
            TabItem4.Header = "目的表"
            TVI1.Header = "目的表"
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed

            FI3.IsSelected = True
            FI3.Visibility = System.Windows.Visibility.Visible
            FI1.Visibility = System.Windows.Visibility.Collapsed
            FI2.Visibility = System.Windows.Visibility.Collapsed
            FI4.Visibility = System.Windows.Visibility.Collapsed
            FI5.Visibility = System.Windows.Visibility.Collapsed
            If VerID = 3 Then
                FI6.Visibility = System.Windows.Visibility.Collapsed
            End If
        End If
        ' This block sets the same values as the type 3 block, but the two are separate copies, so
        ' an edit to one does not reach the other.
        If Type = 4 Then '移动数据
            ExecAdd.IsEnabled = False
            ExecAdd.IsChecked = False
            ExecEdit.IsEnabled = False
            ExecEdit.IsChecked = False
            ExecView.IsEnabled = False
            ExecView.IsChecked = False
            ExecChange.IsEnabled = False
            ExecChange.IsChecked = False
            ExecSave.IsEnabled = True
            ExecSave1.IsEnabled = True
            ExecSave2.IsEnabled = True
            ExecDel.IsEnabled = False
            ExecSub.IsEnabled = True
            ExecBack.IsEnabled = True
            FormulaContent.IsEnabled = True
            ExecManage.IsEnabled = False
            ButtonList.IsEnabled = False
            DeleteRow.IsEnabled = False
            DeleteRow.IsChecked = False
            FillTable.IsEnabled = False
            FillTable.IsChecked = False
            T_FillTable.IsEnabled = False
            IsClearAll.IsEnabled = False
            IsClearFill.IsEnabled = False
            IsClearAll.IsChecked = False
            IsClearFill.IsChecked = False
            IsDistinct.IsEnabled = False
            IsDistinct.IsChecked = False
            IsPreview.IsEnabled = False
            IsPreview.IsChecked = False
            FillListTable.IsEnabled = False
            MergeSingle.IsEnabled = False
            ISSingle.IsEnabled = False
            T_FillListTable.IsEnabled = False
            T_ColumnSort.IsEnabled = False
            IsProcedure.IsEnabled = False
            IsTP.IsEnabled = False
            IsPC.IsChecked = False
            IsPC.IsEnabled = False
            IsUL.IsChecked = False
            IsUL.IsEnabled = False
            T_Top.IsEnabled = False
            IsGroup.IsEnabled = False
            IsGroup.IsChecked = False
            IsDistinct.Content = "重复数据只显示一次"
            IsProcedure.Content = "按存储过程规则提取"
            IsListSet.IsChecked = False
            TabItem1.Header = "筛选并填充"
            TabItem4.Header = "目的表"
            TVI1.Header = "目的表"
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed
            FI3.IsSelected = True
            FI3.Visibility = System.Windows.Visibility.Visible
            FI1.Visibility = System.Windows.Visibility.Collapsed
            FI2.Visibility = System.Windows.Visibility.Collapsed
            FI4.Visibility = System.Windows.Visibility.Collapsed
            FI5.Visibility = System.Windows.Visibility.Collapsed
            If VerID = 3 Then
                FI6.Visibility = System.Windows.Visibility.Collapsed
            End If
        End If
        ' Type 5 is the only block that shows B_AddList and B_DelList and enables FillListTable,
        ' MergeSingle and T_FillListTable. It enables IsDistinct and IsGroup without setting their
        ' checked state. It also leaves IsListSet and FillTable untouched, so their state carries
        ' over from the previous call.
        If Type = 5 Then '数据过滤按钮
            ExecAdd.IsEnabled = True
            ExecEdit.IsEnabled = True
            ExecView.IsEnabled = False
            ExecView.IsChecked = False
            ExecChange.IsEnabled = False
            ExecChange.IsChecked = False
            ' ExecSave and ExecSub are disabled and unchecked here, while ExecSave1 is still
            ' checked and locked as in types 1, 2 and 6.
            ExecSave.IsEnabled = False
            ExecSave.IsChecked = False
            ExecSave1.IsChecked = True
            ExecSave1.IsEnabled = False
            ExecSave2.IsEnabled = False
            ExecDel.IsEnabled = False
            ExecDel.IsChecked = False
            ExecSub.IsEnabled = False
            ExecSub.IsChecked = False
            ExecBack.IsEnabled = False
            ExecBack.IsChecked = False
            FormulaContent.IsEnabled = True
            ExecManage.IsEnabled = True
            ButtonList.IsEnabled = True
            DeleteRow.IsEnabled = False
            DeleteRow.IsChecked = False
            IsDistinct.IsEnabled = True
            IsPreview.IsEnabled = False
            T_FillTable.IsEnabled = True
            IsClearAll.IsEnabled = False
            IsClearFill.IsEnabled = False
            IsClearAll.IsChecked = False
            IsClearFill.IsChecked = False
            FillListTable.IsEnabled = True
            MergeSingle.IsEnabled = True
            ' ISSingle is enabled only when FillListTable is already checked. IsChecked is a
            ' nullable Boolean, and VB treats Nothing as False in this test. When FillListTable is
            ' unchecked, ISSingle is not disabled here and keeps its earlier IsEnabled value.
            ' Every other block disables ISSingle, so it stays disabled unless an earlier type 5
            ' call enabled it.
            If FillListTable.IsChecked Then
                ISSingle.IsEnabled = True
            End If
            T_FillListTable.IsEnabled = True
            T_ColumnSort.IsEnabled = False
            IsProcedure.IsEnabled = True
            IsTP.IsEnabled = False
            IsPC.IsChecked = False
            IsPC.IsEnabled = False
            IsUL.IsChecked = False
            IsUL.IsEnabled = False
            T_Top.IsEnabled = True
            IsGroup.IsEnabled = True
            IsDistinct.Content = "重复数据只显示一次"
            ' IsProcedure is relabelled to say that the button's cell is selected before
            ' execution. Type 8 uses the same caption.
            IsProcedure.Content = "执行前选中按钮所在单元格"
            TabItem1.Header = "筛选并填充"
            TabItem4.Header = "来源表"
            TVI1.Header = "来源表"
            B_AddList.Visibility = System.Windows.Visibility.Visible
            B_DelList.Visibility = System.Windows.Visibility.Visible
            FI2.IsSelected = True
            FI2.Visibility = System.Windows.Visibility.Visible
            FI1.Visibility = System.Windows.Visibility.Collapsed
            FI3.Visibility = System.Windows.Visibility.Collapsed
            FI4.Visibility = System.Windows.Visibility.Collapsed
            FI5.Visibility = System.Windows.Visibility.Collapsed
            If VerID = 3 Then
                FI6.Visibility = System.Windows.Visibility.Collapsed
            End If
        End If
        ' Type 6 matches type 2 with three differences. It disables ExecManage and ButtonList, it
        ' titles TabItem1 as conditions instead of filter and fill, and it selects FI5 instead of
        ' FI3.
        If Type = 6 Then '提取数据
            ExecAdd.IsEnabled = False
            ExecAdd.IsChecked = False
            ExecEdit.IsEnabled = False
            ExecEdit.IsChecked = False
            ExecView.IsEnabled = False
            ExecView.IsChecked = False
            ExecChange.IsEnabled = False
            ExecChange.IsChecked = False
            ExecSave.IsEnabled = True
            ExecSave1.IsChecked = True
            ExecSave1.IsEnabled = False
            ExecSave2.IsEnabled = False
            ExecDel.IsEnabled = True
            ExecSub.IsEnabled = True
            ExecBack.IsEnabled = True
            FormulaContent.IsEnabled = True
            ExecManage.IsEnabled = False
            ButtonList.IsEnabled = False
            DeleteRow.IsEnabled = False
            DeleteRow.IsChecked = False
            FillTable.IsEnabled = False
            FillTable.IsChecked = False
            T_FillTable.IsEnabled = False
            IsClearAll.IsEnabled = False
            IsClearFill.IsEnabled = False
            IsClearAll.IsChecked = False
            IsClearFill.IsChecked = False
            IsDistinct.IsEnabled = False
            IsDistinct.IsChecked = False
            IsPreview.IsEnabled = False
            IsPreview.IsChecked = False
            FillListTable.IsEnabled = False
            MergeSingle.IsEnabled = False
            ISSingle.IsEnabled = False
            T_FillListTable.IsEnabled = False
            T_ColumnSort.IsEnabled = False
            IsProcedure.IsEnabled = False
            IsTP.IsEnabled = False
            IsPC.IsChecked = False
            IsPC.IsEnabled = False
            IsUL.IsChecked = False
            IsUL.IsEnabled = False
            T_Top.IsEnabled = False
            IsGroup.IsEnabled = False
            IsGroup.IsChecked = False
            IsDistinct.Content = "重复数据只显示一次"
            IsProcedure.Content = "按存储过程规则提取"
            IsListSet.IsChecked = False
            TabItem1.Header = "条件"
            TabItem4.Header = "目的表"
            TVI1.Header = "目的表"
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed
            FI5.IsSelected = True
            FI5.Visibility = System.Windows.Visibility.Visible
            FI1.Visibility = System.Windows.Visibility.Collapsed
            FI2.Visibility = System.Windows.Visibility.Collapsed
            FI3.Visibility = System.Windows.Visibility.Collapsed
            FI4.Visibility = System.Windows.Visibility.Collapsed
            If VerID = 3 Then
                FI6.Visibility = System.Windows.Visibility.Collapsed
            End If
        End If
        ' Type 8 disables every Exec action including ExecSave, without changing ExecSave1's
        ' checked state. It keeps FormulaContent, ExecManage and ButtonList enabled.
        If Type = 8 Then '验证填表人员   
            ExecAdd.IsEnabled = False
            ExecAdd.IsChecked = False
            ExecEdit.IsEnabled = False
            ExecEdit.IsChecked = False
            ExecView.IsEnabled = False
            ExecView.IsChecked = False
            ExecChange.IsEnabled = False
            ExecChange.IsChecked = False
            ExecSave.IsEnabled = False
            ExecSave1.IsEnabled = False
            ExecSave2.IsEnabled = False
            ExecDel.IsEnabled = False
            ExecSub.IsEnabled = False
            ExecSub.IsChecked = False
            ExecBack.IsEnabled = False
            ExecBack.IsChecked = False
            FormulaContent.IsEnabled = True
            ExecManage.IsEnabled = True
            ButtonList.IsEnabled = True
            DeleteRow.IsEnabled = False
            DeleteRow.IsChecked = False
            FillTable.IsEnabled = False
            FillTable.IsChecked = False
            T_FillTable.IsEnabled = False
            IsClearAll.IsEnabled = False
            IsClearFill.IsEnabled = False
            IsClearAll.IsChecked = False
            IsClearFill.IsChecked = False
            ' IsDistinct stays enabled here, relabelled as a fill-permission check, while its
            ' checked state is left as before.
            IsDistinct.IsEnabled = True
            IsPreview.IsEnabled = False
            FillListTable.IsEnabled = False
            MergeSingle.IsEnabled = False
            ISSingle.IsEnabled = False
            T_FillListTable.IsEnabled = False
            T_ColumnSort.IsEnabled = False
            IsProcedure.IsEnabled = True
            IsTP.IsEnabled = False
            IsPC.IsChecked = False
            IsPC.IsEnabled = False
            IsUL.IsChecked = False
            IsUL.IsEnabled = False
            T_Top.IsEnabled = False
            IsGroup.IsEnabled = False
            IsGroup.IsChecked = False
            IsDistinct.Content = "验证填报权限"
            IsProcedure.Content = "执行前选中按钮所在单元格"
            IsListSet.IsChecked = False
            ' Only type 8 titles TabItem1 as filter and pass.
            TabItem1.Header = "筛选并传递"
            TabItem4.Header = "目的表"
            TVI1.Header = "目的表"
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed
            ' This is the only block that sets IsProcedure's Visibility. It undoes the collapse
            ' done at the top for VerID 1, 2 or 4, so IsProcedure is visible for type 8 under
            ' every VerID.
            IsProcedure.Visibility = System.Windows.Visibility.Visible
            FI4.IsSelected = True
            FI4.Visibility = System.Windows.Visibility.Visible
            FI1.Visibility = System.Windows.Visibility.Collapsed
            FI2.Visibility = System.Windows.Visibility.Collapsed
            FI3.Visibility = System.Windows.Visibility.Collapsed
            FI5.Visibility = System.Windows.Visibility.Collapsed
            If VerID = 3 Then
                FI6.Visibility = System.Windows.Visibility.Visible
            End If
        End If
    End Sub

End Class
