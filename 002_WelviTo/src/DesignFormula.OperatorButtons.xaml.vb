' Wires the operator toolbar and row-editing buttons of a formula-design control. Every focus
' handler records in WW a short code for the editor that last got focus ("F1" to "F6", "W1" to
' "W5"). InsertOperators reads that code to choose where a clicked operator or SQL keyword is
' written. The list buttons add, delete and reorder rows of the tables F and TQ, rebinding their
' grids after each change. The tree focus handlers store the last-focused tree in CTV and leave WW
' unchanged.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF
Imports System.Data.Wpf.Sqlite

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Appends a row to F with a default value for each listed column (RAP "&gt;", DEFAULTRETURN
    ''' True, SORTTYPE 0, text columns empty). Any exception, such as a column name F lacks, is
    ''' shown in an error box with code E4034 instead of propagating.
    ''' </summary>
    Private Sub B_AddList_Click(sender As Object, e As RoutedEventArgs) Handles B_AddList.Click
        Try
            ListGrid.ItemsSource = Nothing
            ' NewRow gives a row shaped like F, but it is not in F until Rows.Add runs.
            Dim ROW1 As DataRow = F.NewRow
            ROW1.Item("SOURCE") = ""
            ROW1.Item("SOURCEALIAS") = ""
            ROW1.Item("RAP") = ">"
            ROW1.Item("FILLFIELD") = ""
            ROW1.Item("CHAGEFIELD") = False
            ROW1.Item("HIDEFIELD") = False
            ROW1.Item("DEFAULTRETURN") = True
            ROW1.Item("ISBOOL") = False
            ROW1.Item("ISIMAGE") = False
            ROW1.Item("FIELDFORMAT") = ""
            ROW1.Item("SORTTYPE") = 0
            F.Rows.Add(ROW1)
            ' The grid was detached above and is rebound here, so it rebuilds from F.Rows and
            ' shows the new row.
            ListGrid.ItemsSource = F.Rows
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 + "E4034", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row at the grid's selected index, which relies on grid order matching F.Rows
    ''' order since the grid is bound straight to F.Rows. With no selection it returns silently, and
    ''' errors are shown with code E4008.
    ''' </summary>
    Private Sub B_DelList_Click(sender As Object, e As RoutedEventArgs) Handles B_DelList.Click
        If ListGrid.SelectedItem Is Nothing Then Return
        Try
            F.Rows.RemoveAt(ListGrid.SelectedIndex)
            ' Clearing and resetting ItemsSource forces the grid to redraw from the shortened
            ' F.Rows.
            ListGrid.ItemsSource = Nothing
            ListGrid.ItemsSource = F.Rows
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 + "E4008", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected row up one place. FI1 works on TQ through TQ_FieldList and FI2 on F
    ''' through ListGrid, and the two IsSelected tests are separate checks, not alternatives.
    ''' </summary>
    Private Sub B_Up_Click(sender As Object, e As RoutedEventArgs) Handles B_Up.Click
        If FI1.IsSelected Then
            If TQ_FieldList.SelectedItem Is Nothing Then
                C1.WPF.C1MessageBox.Show("请选择需要上移的行！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            ' Index 0 has no row above it, so a warning is shown and nothing moves.
            If TQ_FieldList.SelectedIndex = 0 Then
                C1.WPF.C1MessageBox.Show("已经是第一行，不能上移！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            ' The index is saved before the row is removed and the grid rebound, because both
            ' change the grid's selection. Example: index 3 is removed, reinserted at 2, and the
            ' selection is set to 2.
            Dim SelectedIndex As Integer = TQ_FieldList.SelectedIndex
            ' The row object is read before removal so the same row can be put back one place
            ' higher.
            Dim Row1 As DataRow = TQ.Rows(TQ_FieldList.SelectedIndex)
            TQ.Rows.RemoveAt(SelectedIndex)
            TQ.Rows.Insert(SelectedIndex - 1, Row1)
            TQ_FieldList.ItemsSource = Nothing
            TQ_FieldList.ItemsSource = TQ.Rows
            ' Reselecting the moved row lets repeated clicks keep moving it up.
            TQ_FieldList.SelectedIndex = SelectedIndex - 1
        End If
        If FI2.IsSelected Then
            If ListGrid.SelectedItem Is Nothing Then
                C1.WPF.C1MessageBox.Show("请选择需要上移的行！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            If ListGrid.SelectedIndex = 0 Then
                C1.WPF.C1MessageBox.Show("已经是第一行，不能上移！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            Dim SelectedIndex As Integer = ListGrid.SelectedIndex
            Dim Row1 As DataRow = F.Rows(ListGrid.SelectedIndex)
            F.Rows.RemoveAt(SelectedIndex)
            F.Rows.Insert(SelectedIndex - 1, Row1)
            ListGrid.ItemsSource = Nothing
            ListGrid.ItemsSource = F.Rows
            ListGrid.SelectedIndex = SelectedIndex - 1
        End If
    End Sub

    ''' <summary>
    ''' Mirror of B_Up_Click that moves the selected row one place down in TQ or F.
    ''' </summary>
    Private Sub B_Down_Click(sender As Object, e As RoutedEventArgs) Handles B_Down.Click
        If FI1.IsSelected Then
            If TQ_FieldList.SelectedItem Is Nothing Then
                C1.WPF.C1MessageBox.Show("请选择需要下移的行！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            ' The last row cannot move down. Example: with 5 rows, index 4 triggers the warning.
            If TQ_FieldList.SelectedIndex = TQ_FieldList.Rows.Count - 1 Then
                C1.WPF.C1MessageBox.Show("已经是最后一行，不能下移！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            Dim SelectedIndex As Integer = TQ_FieldList.SelectedIndex
            Dim Row1 As DataRow = TQ.Rows(TQ_FieldList.SelectedIndex)
            TQ.Rows.RemoveAt(SelectedIndex)
            ' After removal the list is one shorter, so inserting at index+1 puts the row after
            ' its old neighbour. Example: index 1 removed, then inserted at 2.
            TQ.Rows.Insert(SelectedIndex + 1, Row1)
            TQ_FieldList.ItemsSource = Nothing
            TQ_FieldList.ItemsSource = TQ.Rows
            TQ_FieldList.SelectedIndex = SelectedIndex + 1
        End If
        If FI2.IsSelected Then
            If ListGrid.SelectedItem Is Nothing Then
                C1.WPF.C1MessageBox.Show("请选择需要下移的行！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            If ListGrid.SelectedIndex = F.Rows.Count - 1 Then
                C1.WPF.C1MessageBox.Show("已经是最后一行，不能下移！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return
            End If
            Dim SelectedIndex As Integer = ListGrid.SelectedIndex
            Dim Row1 As DataRow = F.Rows(ListGrid.SelectedIndex)
            F.Rows.RemoveAt(SelectedIndex)
            F.Rows.Insert(SelectedIndex + 1, Row1)
            ListGrid.ItemsSource = Nothing
            ListGrid.ItemsSource = F.Rows
            ListGrid.SelectedIndex = SelectedIndex + 1
        End If
    End Sub

    ''' <summary>
    ''' Makes the list grid the target for operator buttons.
    ''' </summary>
    Private Sub ListGrid_GotFocus(sender As Object, e As RoutedEventArgs) Handles ListGrid.GotFocus
        WW = "F3"
    End Sub

#Region "列表输入公式"
    ''' <summary>
    ''' Asks for confirmation first because generation overwrites manual edits. The answer is passed
    ''' to YNG as the dialog callback.
    ''' </summary>
    Private Sub B_0_Click(sender As Object, e As RoutedEventArgs) Handles B_0.Click
        C1.WPF.C1MessageBox.Show("是否真的要生成SQL语句，生成时会替换手工修改内容，是否继续？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Information, AddressOf YNG)
    End Sub

    '插入符号到输入项
    Private Sub InsertOperators(ByVal Value As String)
        ' Each branch pads Value with spaces, replaces the target's current selection, moves the
        ' caret to just after the inserted text and refocuses the target. Example: "+" with the
        ' caret after "A" in "A" gives "A + " with the caret at the end. If WW matches no code,
        ' nothing is inserted.
        If WW = "F1" Then
            FormulaContent.SelectedText = " " + Value + " "
            FormulaContent.Select(FormulaContent.SelectionStart + FormulaContent.SelectionLength, 0)
            FormulaContent.Focus()
        Else
        If WW = "W1" Then
            FormulaWhere.SelectedText = " " + Value + " "
            FormulaWhere.Select(FormulaWhere.SelectionStart + FormulaWhere.SelectionLength, 0)
            FormulaWhere.Focus()
        Else
        If WW = "F2" Then
            If TQ_FieldList.Selection.SelectedRows.Count > 0 Then
                ' The F2 cell content must be a StackPanel whose first child is a TextBox, or the
                ' casts throw.
                Dim T As TextBox = CType(CType(TQ_FieldList.Selection.SelectedCells(0).Presenter.Content, StackPanel).Children(0), TextBox)
                T.SelectedText = " " + Value + " "
                T.Select(T.SelectionStart + T.SelectionLength, 0)
                T.Focus()
            End If
        Else
        If WW = "W2" Then
            TQ_FormulaWhere.SelectedText = " " + Value + " "
            TQ_FormulaWhere.Select(TQ_FormulaWhere.SelectionStart + TQ_FormulaWhere.SelectionLength, 0)
            TQ_FormulaWhere.Focus()
        Else
        If WW = "F3" Then
            ' F3 needs a selected cell that has a presenter. The cell content is reached
            ' late-bound: with no Tag its Header is the text box, otherwise the first child of its
            ' inner Content is.
            If ListGrid.Selection.SelectedCells.Count > 0 AndAlso ListGrid.Selection.SelectedCells(0).Presenter IsNot Nothing Then
                Dim T As C1.WPF.C1TextBoxBase
                If ListGrid.Selection.SelectedCells(0).Presenter.Content.Tag Is Nothing Then
                    T = ListGrid.Selection.SelectedCells(0).Presenter.Content.Header
                Else
                    T = ListGrid.Selection.SelectedCells(0).Presenter.Content.Content.Children(0)
                End If
                T.SelectedText = " " + Value + " "
                T.Select(T.SelectionStart + T.SelectionLength, 0)
                T.Focus()
            End If
        Else
        If WW = "W3" Then
            LB_FormulaWhere.SelectedText = " " + Value + " "
            LB_FormulaWhere.Select(LB_FormulaWhere.SelectionStart + LB_FormulaWhere.SelectionLength, 0)
            LB_FormulaWhere.Focus()
        Else
        If WW = "F4" Then
            ' F4 finds the text box the same way as F3 does in HX_FieldList.
            If HX_FieldList.Selection.SelectedCells(0).Presenter IsNot Nothing Then
                Dim T As C1.WPF.C1TextBoxBase
                If HX_FieldList.Selection.SelectedCells(0).Presenter.Content.Tag Is Nothing Then
                    T = HX_FieldList.Selection.SelectedCells(0).Presenter.Content.Header
                Else
                    T = HX_FieldList.Selection.SelectedCells(0).Presenter.Content.Content.Children(0)
                End If
                T.SelectedText = " " + Value + " "
                T.Select(T.SelectionStart + T.SelectionLength, 0)
                T.Focus()
            End If
        Else
        If WW = "W4" Then
            HX_FormulaWhere.SelectedText = " " + Value + " "
            HX_FormulaWhere.Select(HX_FormulaWhere.SelectionStart + HX_FormulaWhere.SelectionLength, 0)
            HX_FormulaWhere.Focus()
        Else
        If WW = "F5" Then
            ' F5 does not insert at a caret. It appends the padded value to the end of the
            ' SOURCEFIELD column of the selected item.
            CD_FieldList.SelectedItem.Item("SOURCEFIELD") = CD_FieldList.SelectedItem.Item("SOURCEFIELD") + " " + Value + " "
        Else
        If WW = "W5" Then
            SC_FormulaWhere.SelectedText = " " + Value + " "
            SC_FormulaWhere.Select(SC_FormulaWhere.SelectionStart + SC_FormulaWhere.SelectionLength, 0)
            SC_FormulaWhere.Focus()
        Else
        If WW = "F6" Then
            ' F6 targets the VC text box.
            VC.SelectedText = " " + Value + " "
            VC.Select(VC.SelectionStart + VC.SelectionLength, 0)
            VC.Focus()
        End If
        End If
        End If
        End If
        End If
        End If
        End If
        End If
        End If
        End If
        End If
    End Sub

    ''' <summary>
    ''' Each of B_1 to B_20 passes one fixed token to InsertOperators, so the inserted text depends
    ''' only on the button and the current WW.
    ''' </summary>
    Private Sub B_1_Click(sender As Object, e As RoutedEventArgs) Handles B_1.Click
        InsertOperators("+")
    End Sub

    Private Sub B_2_Click(sender As Object, e As RoutedEventArgs) Handles B_2.Click
        InsertOperators("-")
    End Sub

    Private Sub B_3_Click(sender As Object, e As RoutedEventArgs) Handles B_3.Click
        InsertOperators("*")
    End Sub

    Private Sub B_4_Click(sender As Object, e As RoutedEventArgs) Handles B_4.Click
        InsertOperators("/")
    End Sub

    Private Sub B_5_Click(sender As Object, e As RoutedEventArgs) Handles B_5.Click
        InsertOperators("=")
    End Sub

    Private Sub B_6_Click(sender As Object, e As RoutedEventArgs) Handles B_6.Click
        InsertOperators(">")
    End Sub

    Private Sub B_7_Click(sender As Object, e As RoutedEventArgs) Handles B_7.Click
        InsertOperators(">=")
    End Sub

    Private Sub B_8_Click(sender As Object, e As RoutedEventArgs) Handles B_8.Click
        InsertOperators("<")
    End Sub

    Private Sub B_9_Click(sender As Object, e As RoutedEventArgs) Handles B_9.Click
        InsertOperators("<=")
    End Sub

    Private Sub B_10_Click(sender As Object, e As RoutedEventArgs) Handles B_10.Click
        ' Two single quotes are inserted together as a quoted empty literal.
        InsertOperators("''")
    End Sub

    Private Sub B_11_Click(sender As Object, e As RoutedEventArgs) Handles B_11.Click
        InsertOperators("<>")
    End Sub

    Private Sub B_12_Click(sender As Object, e As RoutedEventArgs) Handles B_12.Click
        ' These two buttons insert words rather than symbols into the formula text.
        InsertOperators("并且")
    End Sub

    Private Sub B_13_Click(sender As Object, e As RoutedEventArgs) Handles B_13.Click
        InsertOperators("或者")
    End Sub

    Private Sub B_14_Click(sender As Object, e As RoutedEventArgs) Handles B_14.Click
        ' Both parentheses are inserted at once, with the caret left after the closing one.
        InsertOperators("()")
    End Sub

    Private Sub B_15_Click(sender As Object, e As RoutedEventArgs) Handles B_15.Click
        InsertOperators(",")
    End Sub

    Private Sub B_16_Click(sender As Object, e As RoutedEventArgs) Handles B_16.Click
        InsertOperators("SELECT")
    End Sub

    Private Sub B_17_Click(sender As Object, e As RoutedEventArgs) Handles B_17.Click
        InsertOperators("DISTINCT")
    End Sub

    Private Sub B_18_Click(sender As Object, e As RoutedEventArgs) Handles B_18.Click
        InsertOperators("FROM")
    End Sub

    Private Sub B_19_Click(sender As Object, e As RoutedEventArgs) Handles B_19.Click
        InsertOperators("WHERE")
    End Sub

    Private Sub B_20_Click(sender As Object, e As RoutedEventArgs) Handles B_20.Click
        InsertOperators("AS")
    End Sub

#End Region

#Region "三个焦点进入"
    ''' <summary>
    ''' The main formula box becomes the insertion target.
    ''' </summary>
    Private Sub FormulaContent_GotFocus(sender As Object, e As RoutedEventArgs) Handles FormulaContent.GotFocus
        WW = "F1"
    End Sub

    ''' <summary>
    ''' The main condition box becomes the insertion target.
    ''' </summary>
    Private Sub FormulaWhere_GotFocus(sender As Object, e As RoutedEventArgs) Handles FormulaWhere.GotFocus
        WW = "W1"
    End Sub


    ''' <summary>
    ''' Tree focus sets CTV only, so the previous operator target in WW stays active.
    ''' </summary>
    Private Sub TreeTable_GotFocus(sender As Object, e As RoutedEventArgs) Handles TreeTable.GotFocus
        CTV = TreeTable
    End Sub

    Private Sub TreeLocal_GotFocus(sender As Object, e As RoutedEventArgs) Handles TreeLocal.GotFocus
        CTV = TreeLocal
    End Sub

    Private Sub TreeOther_GotFocus(sender As Object, e As RoutedEventArgs) Handles TreeOther.GotFocus
        CTV = TreeOther
    End Sub

#End Region

#Region "第一标签"

    ''' <summary>
    ''' The condition box on the first tab becomes the insertion target.
    ''' </summary>
    Private Sub TQ_FormulaWhere_GotFocus(sender As Object, e As RoutedEventArgs) Handles TQ_FormulaWhere.GotFocus
        WW = "W2"
    End Sub
    ''' <summary>
    ''' Besides setting F2, it selects the row of a cell whose text box took focus, so the selected
    ''' row follows the cell being edited.
    ''' </summary>
    Private Sub TQ_FieldList_GotFocus(sender As Object, e As RoutedEventArgs) Handles TQ_FieldList.GotFocus
        WW = "F2"
        ' The exact type name is compared, so subclasses of TextBox do not match.
        If e.OriginalSource.GetType.ToString = "System.Windows.Controls.TextBox" Then
            ' Walks from TextBox to StackPanel to the cell presenter to find the row index.
            Dim Cell As C1.WPF.DataGrid.DataGridCellPresenter = CType(CType(CType(e.OriginalSource, TextBox).Parent, StackPanel).Parent, C1.WPF.DataGrid.DataGridCellPresenter)
            TQ_FieldList.SelectedIndex = Cell.Row.Index
        End If
    End Sub

#End Region

#Region "第二标签"
    ''' <summary>
    ''' Condition box on the second tab.
    ''' </summary>
    Private Sub LB_FormulaWhere_GotFocus(sender As Object, e As RoutedEventArgs) Handles LB_FormulaWhere.GotFocus
        WW = "W3"
    End Sub

    ''' <summary>
    ''' Field grid on the second tab, handled as F4.
    ''' </summary>
    Private Sub HX_FieldList_GotFocus(sender As Object, e As RoutedEventArgs) Handles HX_FieldList.GotFocus
        WW = "F4"
    End Sub

    ''' <summary>
    ''' Second condition box on the second tab.
    ''' </summary>
    Private Sub HX_FormulaWhere_GotFocus(sender As Object, e As RoutedEventArgs) Handles HX_FormulaWhere.GotFocus
        WW = "W4"
    End Sub


#End Region

#Region "第三标签"

    ''' <summary>
    ''' Condition box on the third tab.
    ''' </summary>
    Private Sub SC_FormulaWhere_GotFocus(sender As Object, e As RoutedEventArgs) Handles SC_FormulaWhere.GotFocus
        WW = "W5"
    End Sub

    ''' <summary>
    ''' Field grid on the third tab. F5 appends to SOURCEFIELD instead of inserting at a caret.
    ''' </summary>
    Private Sub CD_FieldList_GotFocus(sender As Object, e As RoutedEventArgs) Handles CD_FieldList.GotFocus
        WW = "F5"
    End Sub

#End Region


    ''' <summary>
    ''' VC becomes the insertion target under code F6.
    ''' </summary>
    Private Sub VC_GotFocus(sender As Object, e As RoutedEventArgs) Handles VC.GotFocus
        WW = "F6"
    End Sub
End Class
