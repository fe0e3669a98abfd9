' Drives part of the formula design control, which edits SYS_FORMULA records. A tile change shows
' one of three field trees. B_New asks for confirmation, then NewFormula resets every editor
' field, gives the draft a fresh GUID and sets the X flag. B_Save branches on T_Name.Tag: when it
' is empty, the seq, enabled and name values of every grid row go to the database in one
' transaction; otherwise the editor fields are checked and SaveEvent runs after a second
' confirmation.
Imports System.Windows
Imports C1.WPF
Imports C1.WPF.Core
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

#Region "菜单事件"

    'TileTools(0)表字段
    'TileTools(1)表
    'TileTools(2)其他
    Private Sub TileTools_MaximizedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles TileTools.MaximizedIndexChanged

        ' Each maximized index shows exactly one tree; any other index, such as -1, leaves all
        ' three visible.
        If e.NewValue = 0 Then
            TreeOther.Visibility = Visibility.Collapsed
            TreeLocal.Visibility = Visibility.Collapsed
            TreeTable.Visibility = Visibility.Visible
        ElseIf e.NewValue = 1 Then
            TreeOther.Visibility = Visibility.Collapsed
            TreeLocal.Visibility = Visibility.Visible
            TreeTable.Visibility = Visibility.Collapsed
        ElseIf e.NewValue = 2 Then
            TreeOther.Visibility = Visibility.Visible
            TreeLocal.Visibility = Visibility.Collapsed
            TreeTable.Visibility = Visibility.Collapsed
        Else
            TreeOther.Visibility = Visibility.Visible
            TreeLocal.Visibility = Visibility.Visible
            TreeTable.Visibility = Visibility.Visible
        End If
    End Sub


    Private Sub B_New_Click(sender As Object, e As RoutedEventArgs) Handles B_New.Click

        ' NewFormula is reached only from this callback, and only when the user answers OK.
        C1MessageBox.Show("是否创建新的表间公式？", MsgT1, C1.WPF.C1MessageBoxButton.OKCancel, C1.WPF.C1MessageBoxIcon.Question, Sub(a)
                                                                                                                       If a = MessageBoxResult.OK Then

                                                                                                                           NewFormula()
                                                                                                                       End If
                                                                                                                   End Sub)


    End Sub

    Private Sub NewFormula()

        ' X is the edit flag that NewFormula itself sets further down, so starting a second new
        ' formula during an edit is refused.
        If X = True Then
            C1.WPF.C1MessageBox.Show("表间公式处于编辑状态，不能新建！", MsgT2,
                   C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If


        B_Edit.Content = "取消"

        ' The panel width goes into SPW before SP1 collapses to zero, and the list is disabled so
        ' its selection cannot change while the draft is open.
        SPW = SP1.Width
        SP1.Width = New GridLength(0)
        FormulaList.IsEnabled = False

        ' The new GUID becomes the draft's FID, and a non-empty Tag sends B_Save down its
        ' validation path instead of its list-update path; the "NEW" tag on IsEnable marks the
        ' record as unsaved.
        T_Name.Tag = System.Guid.NewGuid.ToString()
        T_Name.Text = ""
        IsEnable.Tag = "NEW"
        IsEnable.IsChecked = True
        IsShare.IsChecked = False

        FormulaType1.IsChecked = True

        ExecAdd.IsChecked = False
        ExecEdit.IsChecked = False
        ExecView.IsChecked = False
        ExecManage.IsChecked = False
        ExecChange.IsChecked = False
        ExecSave.IsChecked = False
        ExecSub.IsChecked = False
        ExecBack.IsChecked = False
        DeleteRow.IsChecked = False

        IsClearAll.IsChecked = False
        IsClearFill.IsChecked = False
        IsProcedure.IsChecked = False
        IsTP.IsChecked = False
        IsSQL.IsChecked = False
        IsFlow.IsChecked = False
        IsGroup.IsChecked = True
        IsPC.IsChecked = False
        IsUL.IsChecked = False

        FI0.Visibility = Visibility.Collapsed
        TabControl1.SelectedIndex = 0
        ButtonList.Text = ""
        FormulaContent.Text = ""
        FormulaWhere.Text = ""
        TQ_FormulaWhere.Text = ""
        HX_FormulaWhere.Text = ""
        LB_FormulaWhere.Text = ""
        SC_FormulaWhere.Text = ""
        IsDistinct.Content = "重复数据只显示一次"
        IsProcedure.Content = "按存储过程规则提取"
        T_Remark.Text = ""
        T_ColumnSort.Text = ""
        T_Top.Value = 0
        ' The order number comes from GetFormulaSeq, so the draft starts with a non-empty,
        ' presumably numeric T_Seq.
        T_Seq.Text = GetFormulaSeq()
        IsGroup.IsChecked = True

        ListHas.Items.Clear()
        VC.Text = ""
        VM.Text = ""
        VN.IsChecked = False

        FormulaList.SelectedIndex = -1

        ' The first fill table is preselected. FillTable starts unchecked only when that item's
        ' TabIndex is 1; for example, TabIndex 0 leaves it checked.
        If T_FillTable.Items.Count > 0 Then

            T_FillTable.SelectedIndex = 0
            If T_FillTable.SelectedItem.TabIndex = 1 Then

                FillTable.IsChecked = False
            Else

                FillTable.IsChecked = True
            End If

        End If

        ' S and X are set before the refresh calls below, so those calls already run in edit state
        ' for the new FID.
        S = -1
        X = True
        ' Passing Nothing as the event args reruns the tree-selection handler directly to refresh
        ' dependent UI.
        TreeTemp_SelectionChanged(TreeTemp, Nothing)
        SetNodes("", True)
        SetYesNo(True)
        FillSet(1)
        FillList(T_Name.Tag)
        SetLocalList()
        SetTQField()
    End Sub

    Private Sub B_Save_Click(sender As Object, e As RoutedEventArgs) Handles B_Save.Click

        ' An empty Tag means no formula is loaded, so Save persists the list grid's edits instead.
        If T_Name.Tag = "" Then
            '//更新顺序
            ClearCmdB()

            ' In Transaction mode, the work is carried by the TransactionItems added below.
            CmdB.CommandText = "A"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Transaction

            ' One parameterized UPDATE is queued per grid row, indexed I - 1 because the loop is
            ' one-based. An empty grid queues nothing.
            For I = 1 To FormulaList.Rows.Count
                Dim T1 As TransactionItem = New TransactionItem

                T1.CommandText = "UPDATE SYS_FORMULA SET SEQ=@SEQ,ISENABLE=@ISENABLE,FORMULANAME=@FORMULANAME WHERE FID=@FID"
                T1.CommandType = DbCommandType.Text
                T1.Parameters.Clear()
                T1.Parameters.AddWithValue("@SEQ", FormulaList.Rows(I - 1).DataItem("SEQ"))
                T1.Parameters.AddWithValue("@ISENABLE", FormulaList.Rows(I - 1).DataItem("ISENABLE"))
                T1.Parameters.AddWithValue("@FORMULANAME", FormulaList.Rows(I - 1).DataItem("FORMULANAME").ToString)
                T1.Parameters.AddWithValue("@FID", FormulaList.Rows(I - 1).DataItem("FID").ToString)

                CmdB.Transaction.Add(T1)

            Next

            ' A non-empty ErrMsg signals failure; the data is reloaded only on success.
            Dim re1 As DbCommandExecuteResult = CmdB.Execute

            If re1.ErrMsg <> "" Then
                C1.WPF.C1MessageBox.Show(re1.ErrMsg, MsgT3 & "E4026",
                   C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Else
                '//重新加载数据
                LoadAllData(2)
                C1.WPF.C1MessageBox.Show("保存表间公式列表完成！", MsgT1,
               C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            End If

        Else

            ' Name and order are checked first, and each failure shows a warning and leaves
            ' without saving.
            If T_Name.Text = "" Then
                C1.WPF.C1MessageBox.Show("公式名称不能为空！", MsgT2,
                   C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If

            If T_Seq.Text = "" Then
                C1.WPF.C1MessageBox.Show("公式顺序不能为空！", MsgT2,
                   C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If

            If Not IsNumeric(T_Seq.Text) Then
                C1.WPF.C1MessageBox.Show("公式顺序必须为整数！", MsgT2,
                   C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' The values are nullable because IsChecked is Boolean?. With lifted AndAlso, B1 =
            ' True holds only when every operand is True; Nothing or False blocks the warning.
            Dim B1, B2, B3, B4 As Boolean?

            B2 = FormulaType2.IsChecked

            B4 = ExecSave.IsChecked

            ' A write-back formula (type 2) may not have both save and delete execution checked;
            ' all three boxes must be checked to trigger this.
            B1 = B2 AndAlso B4

            B3 = ExecDel.IsChecked

            B1 = B1 AndAlso B3

            If B1 = True Then
                C1.WPF.C1MessageBox.Show("回写公式不能同时勾选保存执行和删除执行！", MsgT2,
                   C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If

            B1 = ExecManage.IsChecked

            ' The warning fires only when ExecManage is checked and no button name is entered; a
            ' non-empty ButtonList forces False.
            B1 = If(ButtonList.Text = "", B1, False)

            If B1 = True Then
                C1.WPF.C1MessageBox.Show("没有选择按钮名称！", MsgT2,
                   C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If


            ' Type 1 needs a fill table name when FillTable is checked. Type 5 needs a list table
            ' name when FillListTable is checked. Other types skip both checks.
            B1 = FormulaType1.IsChecked
            If B1 = True Then
                B1 = FillTable.IsChecked
                B1 = If(T_FillTable.Text = "", B1, False)
                If B1 = True Then
                    C1.WPF.C1MessageBox.Show("没有选择填充表名！", MsgT2,
                   C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If

            Else
                B1 = FormulaType5.IsChecked
                If B1 = True Then
                    B1 = FillListTable.IsChecked
                    B1 = If(T_FillListTable.Text = "", B1, False)
                    If B1 = True Then
                        C1.WPF.C1MessageBox.Show("没有选择填充表名！", MsgT2,
                       C1.WPF.C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If
            End If

            ' SaveEvent runs only if the user confirms.
            C1.WPF.C1MessageBox.Show("是否更新表间公式内容？", MsgT1,
               C1.WPF.C1MessageBoxButton.OKCancel, C1MessageBoxIcon.Question, Sub(a)
                                                                                  If a = MessageBoxResult.OK Then

                                                                                      SaveEvent()
                                                                                  End If
                                                                              End Sub)

            ' Returns right after showing the dialog; the actual save happens later in the
            ' callback.
            Exit Sub

        End If


    End Sub

#End Region


End Class
