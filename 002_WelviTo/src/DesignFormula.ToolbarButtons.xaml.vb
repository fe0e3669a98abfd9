' Runs the toolbar of the inter-table formula designer: it enters and leaves edit mode, deletes,
' tests, reorders, enables, disables and copies formulas. The caption of B_Edit is the mode flag:
' "编辑" means not editing and "取消" means editing, and B_Test reads the same caption. Entering edit
' mode runs GetTableList, SetTableList and then a loader picked by the checked FormulaType button.
' Deleting and copying both reload the list through LoadAllData(2). Reordering moves rows inside
' Ds(0) and renumbers SEQ.
Imports C1.WPF
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Windows.Controls
Imports System.Windows.Controls
Imports System.Windows
Imports C1.WPF.DataGrid
Imports C1.WPF.C1Chart

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Entering edit mode saves the SP1 width in SPW so that cancelling can restore it. The caption
    ''' changes before any loader runs, so if a loader fails and the method exits, the list stays
    ''' disabled and the next click takes the cancel branch.
    ''' </summary>
    Sub B_Edit_Click(
            ByVal sender As System.Object,
            ByVal e As System.Windows.RoutedEventArgs) _
            Handles B_Edit.Click
        If B_Edit.Content = "编辑" Then
            If FormulaList.SelectedItem Is Nothing Then
                C1MessageBox.Show("没有选择表间公式，不能编辑！", Title:=KBModule.MsgT2, Icon:=C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            FormulaList.IsEnabled = False
            SPW = SP1.Width
            SP1.Width = New GridLength(0)
            B_Edit.Content = "取消"

            Dim S As String = FormulaList.Rows(FormulaList.SelectedIndex).DataItem("FID")
            Dim D As Integer = FormulaList.Rows(FormulaList.SelectedIndex).DataItem("FORMULATYPE")
            ' The FID is kept on T_Name.Tag while editing, and the cancel branch clears it.
            T_Name.Tag = S
            If GetTableList() Then
                If SetTableList() Then
                    ' These are separate Ifs, not ElseIf. Types 2, 3 and 4 share one path, and it
                    ' never calls AnalyticalFormula, unlike types 1, 5 and 8. Because of AndAlso,
                    ' HXList is skipped when SetHXField(1) returns False.
                    If FormulaType1.IsChecked Then
                        If TQList(S) Then
                            AnalyticalFormula(False)
                        Else
                            Exit Sub
                        End If
                    End If
                    If FormulaType2.IsChecked Or
                        FormulaType3.IsChecked Or
                        FormulaType4.IsChecked Then
                        If SetHXField(1) AndAlso HXList(S) Then
                        Else
                            Exit Sub
                        End If
                    End If
                    If FormulaType5.IsChecked Then
                        If FillList(S) Then
                            AnalyticalFormula(False)
                        Else
                            Exit Sub
                        End If
                    End If
                    If FormulaType8.IsChecked Then
                        SetCDField(1)
                        If CDList(S) Then
                            AnalyticalFormula(False)
                        Else
                            Exit Sub
                        End If
                    End If
                    ' This is reached only after the loader for the checked type succeeds, or when
                    ' none of the listed types is checked. FillSet gets the FORMULATYPE value that
                    ' was read from the row.
                    X = True
                    SetYesNo(True)
                    FillSet(D)
                    SetLocalList()
                    If IsSQL.IsChecked Then
                        FI0.IsSelected = True
                    End If
                End If
            End If
        Else
            ' Cancelling restores the saved width and hides FI6. It selects FI1 for type 1 and FI4
            ' for type 8, and any other type keeps the current tab.
            B_Edit.Content = "编辑"
            SP1.Width = SPW
            FormulaList.IsEnabled = True
            FI6.Visibility = System.Windows.Visibility.Collapsed
            FI6.IsSelected = False
            If FormulaType1.IsChecked Then
                FI1.IsSelected = True
            Else
                If FormulaType8.IsChecked Then
                    FI4.IsSelected = True
                End If
            End If
            T_Name.Tag = Nothing
            X = False
            SetYesNo(False)
        End If
    End Sub
    Sub B_Del_Click(
            ByVal sender As System.Object,
            ByVal e As System.Windows.RoutedEventArgs) _
            Handles B_Del.Click
        If FormulaList.SelectedItem Is Nothing Then
            C1MessageBox.Show("没有选择表间公式，不能删除！", Title:=KBModule.MsgT2, Icon:=C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The delete, move and copy handlers all refuse to run while X is True.
        If X = True Then
            C1MessageBox.Show("表间公式处于编辑状态，不能删除！", Title:=KBModule.MsgT2, Icon:=C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The confirmation works through a callback, so DelFormula runs only when the user answers
        ' Yes.
        C1.WPF.C1MessageBox.Show("是否真的要删除选中的表间公式？", KBModule.MsgT1, C1.WPF.C1MessageBoxButton.YesNo, C1.WPF.C1MessageBoxIcon.Question, Sub(a) If a = MessageBoxResult.Yes Then DelFormula())
    End Sub
    ''' <summary>
    ''' This method queues four DELETEs on CmdB.Transaction, one each for SYS_FORMULA,
    ''' SYS_FORMULA_LIST, SYS_FORMULA_TABLE and SYS_FORMULA_FILL, all keyed by the FID of the Ds(0)
    ''' row at FormulaList.SelectedIndex. That index matches because the grid is bound to
    ''' Ds(0).Rows.
    ''' </summary>
    Private Sub DelFormula()
        Dim ri As DbCommandExecuteResult
        Dim ti As TransactionItem
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        ti = New TransactionItem
        ' Single quotes are doubled so the FID stays inside its literal; for example, O'1 becomes
        ' 'O''1'.
        ti.CommandText = "DELETE FROM SYS_FORMULA WHERE FID='" + Replace(Convert.ToString(Ds(0).Rows(FormulaList.SelectedIndex).Item("FID")), "'", "''") + "'"
        ti.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(ti)
        ti = New TransactionItem
        ti.CommandText = "DELETE FROM SYS_FORMULA_LIST WHERE FID='" + Replace(Convert.ToString(Ds(0).Rows(FormulaList.SelectedIndex).Item("FID")), "'", "''") + "'"
        ti.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(ti)
        ti = New TransactionItem
        ti.CommandText = "DELETE FROM SYS_FORMULA_TABLE WHERE FID='" + Replace(Convert.ToString(Ds(0).Rows(FormulaList.SelectedIndex).Item("FID")), "'", "''") + "'"
        ti.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(ti)
        ti = New TransactionItem
        ti.CommandText = "DELETE FROM SYS_FORMULA_FILL WHERE FID='" + Replace(Convert.ToString(Ds(0).Rows(FormulaList.SelectedIndex).Item("FID")), "'", "''") + "'"
        ti.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(ti)
        ri = CmdB.Execute
        ' A non-empty ErrMsg means failure and is shown with code E4025. On success, the list is
        ' reloaded and the count is refreshed.
        If ri.ErrMsg <> "" Then
            C1MessageBox.Show(ri.ErrMsg, Title:=KBModule.MsgT3 & "E4025", Icon:=C1MessageBoxIcon.Error)
        Else
            C1MessageBox.Show("删除表间公式完成！", Title:=KBModule.MsgT1, Icon:=C1MessageBoxIcon.Information)
            LoadAllData(2)
            GetFormulaCount()
        End If
        ri = Nothing
    End Sub
    Private Sub B_Dictionary_Click(sender As Object, e As RoutedEventArgs) Handles B_Dictionary.Click
        ShowDictionary("")
    End Sub
    ''' <summary>
    ''' The data dictionary; a statement given in SD is run as it opens and its rows, or the
    ''' error, are shown there (as ChildManage's duplicate search does).
    ''' </summary>
    Private Sub ShowDictionary(ByVal SD As String)
        ' The dictionary is shown in a modal, fixed-size C1Window, and SD is placed in T_SQL
        ' before the window opens.
        Dim C As New C1Window
        Dim CC As New Dictionary
        CC.T_SQL.Text = SD
        C.Style = Application.Current.Resources("C1WindowStyle")
        C.Content = CC
        C.CenterOnScreen()
        C.IsActive = False
        C.IsResizable = False
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.Header = "数据字典"
        C.ShowModal()
    End Sub
    Private Sub B_Test_Click(sender As Object, e As RoutedEventArgs) Handles B_Test.Click
        ' Testing needs edit mode, which is read from the button caption, and type 8 is refused.
        ' If IsSQL is unchecked, GenerateSQL(False) must succeed before AnalyticalFormula(True)
        ' runs.
        If B_Edit.Content = "编辑" Then
            C1MessageBox.Show("只有编辑状态下才能进行公式测试！", Title:=KBModule.MsgT2, Icon:=C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If FormulaType8.IsChecked Then
            C1MessageBox.Show("传递目前不能接受测试！", Title:=KBModule.MsgT2, Icon:=C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If Not IsSQL.IsChecked Then
            If Not GenerateSQL(False) Then Exit Sub
        End If
        AnalyticalFormula(True)
        Dim SB As String = FormulaContent.Text
        If FormulaType1.IsChecked Or FormulaType5.IsChecked Then
            If SB <> "" Then
                Dim S As String
                ' Each TreeLocal Uid loses its "BBB." prefix, and the result is removed as a
                ' qualifier. For example, Uid "BBB.T1" turns "本报表.T1.AMT" into "AMT".
                For I As Integer = 1 To TreeLocal.Items.Count
                    S = Replace(TreeLocal.Items(I - 1).Uid, "BBB.", "")
                    SB = Replace(SB, "本报表." + S + ".", "")
                Next
            End If
        End If
        ' Brackets and any leftover "本报表." prefixes are stripped, and the statement is then the
        ' content, a space and FormulaWhere.
        SB = Replace(SB, "[", "")
        SB = Replace(SB, "]", "")
        SB = Replace(SB, "本报表.", "")
        Dim SC As String = FormulaWhere.Text

        Dim SD As String = SB + " " + SC
        ShowDictionary(SD)
    End Sub

    Private Sub B_GridDown_Click(sender As Object, e As RoutedEventArgs) Handles B_GridDown.Click
        Dim DR As DataRow
        Dim I As Integer

        If X = True Then
            C1MessageBox.Show("表间公式处于编辑状态，不能移动！", Title:=KBModule.MsgT2, Icon:=C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If FormulaList.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要下移的行！", Title:=KBModule.MsgT1, Icon:=C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The last-row check compares against the Ds(0) row count, not the grid's item count.
        If FormulaList.SelectedIndex = Ds(0).Rows.Count - 1 Then
            C1MessageBox.Show("已经是最后一行，不能下移！", Title:=KBModule.MsgT1, Icon:=C1MessageBoxIcon.Information)
            Exit Sub
        End If
        I = FormulaList.SelectedIndex
        DR = Ds(0).Rows(FormulaList.SelectedIndex)
        ' The row is removed and then inserted at I+1. With rows A, B and C and A selected,
        ' removing A leaves B, C, and inserting at 1 gives B, A, C.
        Ds(0).Rows.RemoveAt(I)
        Ds(0).Rows.Insert(I + 1, DR)
        ' Clearing ItemsSource and then assigning it again makes the grid rebind to the new row
        ' order. The moved row is then selected again.
        FormulaList.ItemsSource = Nothing
        FormulaList.ItemsSource = Ds(0).Rows
        FormulaList.SelectedIndex = I + 1
        GenerateSEQ()
    End Sub

    Private Sub B_GridUp_Click(sender As Object, e As RoutedEventArgs) Handles B_GridUp.Click
        Dim DR As DataRow
        Dim I As Integer

        If X = True Then
            C1MessageBox.Show("表间公式处于编辑状态，不能移动！", Title:=KBModule.MsgT2, Icon:=C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If FormulaList.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要上移的行！", Title:=KBModule.MsgT1, Icon:=C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If FormulaList.SelectedIndex = 0 Then
            C1MessageBox.Show("已经是第一行，不能上移！", Title:=KBModule.MsgT1, Icon:=C1MessageBoxIcon.Information)
            Exit Sub
        End If
        I = FormulaList.SelectedIndex
        DR = Ds(0).Rows(FormulaList.SelectedIndex)
        Ds(0).Rows.RemoveAt(I)
        ' Moving up mirrors moving down. With rows A, B and C and C selected (I=2), the result is
        ' A, C, B, and the selection goes to index 1.
        Ds(0).Rows.Insert(I - 1, DR)
        FormulaList.ItemsSource = Nothing
        FormulaList.ItemsSource = Ds(0).Rows
        FormulaList.SelectedIndex = I - 1
        GenerateSEQ()
    End Sub
    ''' <summary>
    ''' SEQ is set to the row position times 10, so three rows get 10, 20 and 30. This only changes
    ''' the in-memory rows, and nothing is saved here.
    ''' </summary>
    Private Sub GenerateSEQ()
        For I As Integer = 1 To Ds(0).Rows.Count
            Ds(0).Rows(I - 1)("SEQ") = I * 10
        Next
    End Sub

    Private Sub CopyCurrentItem_Click(sender As Object, e As RoutedEventArgs) Handles CopyCurrentItem.Click
        CopyCurrentFormula()
    End Sub

    Private Sub CopyShareItem_Click(sender As Object, e As RoutedEventArgs) Handles CopyShareItem.Click
        CopyShareFormula()
    End Sub


    Private Sub StartAllItem_Click(sender As Object, e As RoutedEventArgs) Handles StartAllItem.Click
        ' This sets ISENABLE on every row of Ds(0) in memory. Unlike the move handlers, it does
        ' not check X.
        For I As Integer = 1 To Ds(0).Rows.Count
            Ds(0).Rows(I - 1)("ISENABLE") = True
        Next
    End Sub

    Private Sub StopAllItem_Click(sender As Object, e As RoutedEventArgs) Handles StopAllItem.Click
        For I As Integer = 1 To Ds(0).Rows.Count
            Ds(0).Rows(I - 1)("ISENABLE") = False
        Next
    End Sub

    ''' <summary>
    ''' ChildShare gets the hosting window through W and the template id through RID, which comes
    ''' from Me.Tag.
    ''' </summary>
    Private Sub CopyShareFormula()
        If X Then
            C1MessageBox.Show("表间公式处于编辑状态，不能复制！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' ChildShare copies the ticked shared formulas into this template (RID); the list is
        ' reloaded when it closes.
        Dim C As New C1Window
        Dim CS As New ChildShare
        C.Style = Application.Current.Resources("C1WindowStyle")
        CS.W = C
        CS.RID = Me.Tag
        C.Content = CS
        C.Header = "复制共享公式"
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.IsResizable = False
        C.CenterOnScreen()
        ' The Closed handler is attached before ShowModal, so the list reloads however the window
        ' is closed.
        AddHandler C.Closed, Sub(s1 As Object, e1 As EventArgs) ChildShareClose()
        C.ShowModal()
    End Sub
    Private Sub ChildShareClose()
        ' This reloads the list the same way as after a delete, with LoadAllData(2).
        W.IsActive = True
        LoadAllData(2)
    End Sub
End Class
