' Handles the list-grouping part of the formula designer, where up to two levels of grouping can
' be set for a formula. LoadTypeDB reads the saved rows for the formula into FT. LoadType then
' fills four combo boxes from the rows of F and preselects entries from the first two rows of FT.
' B_Set checks the choices and keeps the texts in the combos' Tag properties, and SaveType writes
' them back as one delete-then-insert transaction. The rest of the file toggles panel layouts,
' syncs check boxes and grid selections, and opens small dialogs.
Imports C1.WPF.DataGrid
Imports C1.WPF
Imports SpreadsheetGear
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Imports System.Data.Wpf.Sqlite

Partial Public Class DesignFormula
    Inherits UserControl

    ''' <summary>
    ''' Returns an empty string when no tree item is selected. Otherwise it returns the item's Tag
    ''' without its last character, so a Tag of "ABC1" gives "ABC".
    ''' </summary>
    Private Function GetTreeID() As String
        If TreeTemp.SelectedItem Is Nothing Then
            Return ""
        Else
            Dim CDS As C1.WPF.C1TreeViewItem = TreeTemp.SelectedItem
            Dim IDT As String = ""
            If CDS Is Nothing Then
                IDT = ""
            Else
                IDT = Left(CDS.Tag, CDS.Tag.length - 1)
            End If
            Return IDT
        End If
    End Function
    ''' <summary>
    ''' With IsClaer True, every node check box is cleared. Otherwise a node is checked when its Tag
    ''' appears anywhere in NS as a substring, as tested by InStr. NS in the "a, b, " form that
    ''' GetSelNodes builds therefore rechecks the same nodes.
    ''' </summary>
    Private Sub SetNodes(NS As String, IsClaer As Boolean)
        For I As Integer = 1 To T_Nodes.Items.Count
            If IsClaer = False Then
                Dim CH As New CheckBox
                CH = CType(T_Nodes.Items(I - 1).Content, CheckBox)
                ' InStr returns 0 when the tag is not found, so only a positive position counts as
                ' a match.
                If InStr(NS, T_Nodes.Items(I - 1).Tag.ToString) > 0 Then
                    CH.IsChecked = True
                Else
                    CH.IsChecked = False
                End If
            Else
                Dim CH As New CheckBox
                CH = CType(T_Nodes.Items(I - 1).Content, CheckBox)
                CH.IsChecked = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Joins the Tags of the checked nodes, in list order, with a ", " after each one. Checked tags
    ''' A and C give "A, C, ", including the trailing separator, and no checked nodes give an empty
    ''' string.
    ''' </summary>
    Private Function GetSelNodes() As String
        Dim D As String = ""
        For I As Integer = 1 To T_Nodes.Items.Count
            Dim CH As New CheckBox
            CH = CType(T_Nodes.Items(I - 1).Content, CheckBox)
            If CH.IsChecked = True Then
                D += T_Nodes.Items(I - 1).Tag.ToString + ", "
            End If
        Next
        Return D
    End Function
    ''' <summary>
    ''' ISSingle is usable only while FillListTable is checked. Unchecking FillListTable also
    ''' unchecks ISSingle, so no hidden checked state is left behind.
    ''' </summary>
    Private Sub FillListTable_Click(sender As Object, e As RoutedEventArgs) Handles FillListTable.Click
        If FillListTable.IsChecked = True Then
            ISSingle.IsEnabled = True
        Else
            ISSingle.IsEnabled = False
            ISSingle.IsChecked = False
        End If
    End Sub
    Private Sub B_Content_Click(sender As Object, e As RoutedEventArgs)
        Dim Lwz As String = ""
        Dim Turn As String = ""
        Dim CON As String = ""

        ' The button sits in a StackPanel whose parent is the grid cell presenter, so two Parent
        ' steps reach the cell and its bound row.
        Dim CellP As DataGridCellPresenter = CType((CType(sender, Button).Parent), StackPanel).Parent
        If Not CellP Is Nothing Then
            ' Only the button named B_Content7 fills in the caption and the current SOURCEFIELD
            ' value. For any other sender, SetCondition receives empty strings for both.
            If sender.Name = "B_Content7" Then
                CON = "提取来源字段"
                Lwz = CellP.Cell.Value.Item("SOURCEFIELD")
            End If
            SetCondition(Lwz, Turn, CON, CellP.Cell.Value, TreeTable, TreeLocal, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' Loads this formula's saved grouping rows into FT, ordered by SEQ, so row 0 is level one and
    ''' row 1 is level two for LoadType.
    ''' </summary>
    Private Sub LoadTypeDB()
        ClearCmdB()
        CmdB.CommandText = "Select SOFIELD, OBFIELD, AD FROM SYS_FORMULA_LIST_TREE WHERE FID='" + T_Name.Tag + "' ORDER BY SEQ"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CER As DbCommandExecuteResult = CmdB.Execute
        If CER.ErrMsg = "" Then
            FT = CER.ReaderResult
            Dim HHT As TextBlock = CType(C_ListType.Header, TextBlock)
            ' The header text turns red when any grouping is saved and black when none is. This
            ' gives a visible cue without opening the drop-down.
            If FT.Rows.Count > 0 Then
                HHT.Foreground = New SolidColorBrush(Media.Color.FromArgb(255, 255, 0, 0))
            Else
                HHT.Foreground = New SolidColorBrush(Media.Color.FromArgb(255, 0, 0, 0))
            End If
            ' FT keeps its own reference to the reader table, so the result object can be released
            ' here.
            CER.ReaderResult = Nothing
            CER = Nothing
            GC.Collect()
        Else
            C1.WPF.C1MessageBox.Show(CER.ErrMsg, MsgT3 + "E4055", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
    End Sub
    ''' <summary>
    ''' Builds four parallel item lists from F, one fresh C1ComboBoxItem per row and combo, because
    ''' one item cannot belong to two combo boxes. Each item shows SOURCEALIAS and carries SOURCE in
    ''' its Tag.
    ''' </summary>
    Private Sub LoadType()
        C_ONE.Items.Clear()
        C_TWO.Items.Clear()
        C_ONE_O.Items.Clear()
        C_TWO_O.Items.Clear()
        Dim OneT As C1ComboBoxItem
        For I = 1 To F.Rows.Count
            OneT = New C1.WPF.C1ComboBoxItem
            OneT.Content = F.Rows(I - 1).Item("SOURCEALIAS")
            OneT.Tag = F.Rows(I - 1).Item("SOURCE")
            ' Level-one combos match against FT row 0, and level-two combos match against row 1.
            ' The Count checks keep a formula with zero or one saved row from indexing a missing
            ' row.
            If FT.Rows.Count > 0 Then
                If OneT.Tag = FT.Rows(0).Item("SOFIELD") Then
                    OneT.IsSelected = True
                End If
            End If
            C_ONE.Items.Add(OneT)
            OneT = New C1.WPF.C1ComboBoxItem
            OneT.Content = F.Rows(I - 1).Item("SOURCEALIAS")
            OneT.Tag = F.Rows(I - 1).Item("SOURCE")
            If FT.Rows.Count > 1 Then
                If OneT.Tag = FT.Rows(1).Item("SOFIELD") Then
                    OneT.IsSelected = True
                End If
            End If
            C_TWO.Items.Add(OneT)
            OneT = New C1.WPF.C1ComboBoxItem
            OneT.Content = F.Rows(I - 1).Item("SOURCEALIAS")
            OneT.Tag = F.Rows(I - 1).Item("SOURCE")
            If FT.Rows.Count > 0 Then
                If OneT.Tag = FT.Rows(0).Item("OBFIELD") Then
                    OneT.IsSelected = True
                    ' An AD of "DESC" on the matched order-by field selects index 1 of the
                    ' direction combo. Any other value leaves the direction as it was.
                    If FT.Rows(0).Item("AD") = "DESC" Then
                        C_ONE_D.SelectedIndex = 1
                    End If
                End If
            End If
            C_ONE_O.Items.Add(OneT)
            OneT = New C1.WPF.C1ComboBoxItem
            OneT.Content = F.Rows(I - 1).Item("SOURCEALIAS")
            OneT.Tag = F.Rows(I - 1).Item("SOURCE")
            If FT.Rows.Count > 1 Then
                If OneT.Tag = FT.Rows(1).Item("OBFIELD") Then
                    OneT.IsSelected = True
                    If FT.Rows(1).Item("AD") = "DESC" Then
                        C_TWO_D.SelectedIndex = 1
                    End If
                End If
            End If
            C_TWO_O.Items.Add(OneT)
        Next
        ' Texts kept in the Tags by B_Set override the database preselection. Unsaved edits
        ' therefore reappear each time the drop-down is reopened, until B_Clear empties the Tags.
        If Not C_ONE.Tag Is Nothing Then
            C_ONE.Text = C_ONE.Tag
        End If
        If Not C_TWO.Tag Is Nothing Then
            C_TWO.Text = C_TWO.Tag
        End If
        If Not C_ONE_O.Tag Is Nothing Then
            C_ONE_O.Text = C_ONE_O.Tag
        End If
        If Not C_TWO_O.Tag Is Nothing Then
            C_TWO_O.Text = C_TWO_O.Tag
        End If
    End Sub
    ''' <summary>
    ''' All saved grouping rows for the formula are deleted first, then up to two rows are inserted
    ''' with SEQ 1 and 2, all inside one transaction. An empty C_ONE text stores nothing for level
    ''' one, and the same holds for C_TWO at level two.
    ''' </summary>
    Private Function SaveType() As Boolean
        Try
            ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Transaction
            Dim TItem As New TransactionItem
            TItem.CommandText = "DELETE FROM SYS_FORMULA_LIST_TREE WHERE FID=@FID"
            TItem.CommandType = DbCommandType.Text
            TItem.Parameters.AddWithValue("@FID", T_Name.Tag & "")
            CmdB.Transaction.Add(TItem)
            If C_ONE.Text <> "" Then
                TItem = New TransactionItem
                Dim OB As String = ""
                ' An unselected or untagged order-by combo is stored as an empty OBFIELD, not as
                ' null.
                If Not C_ONE_O.SelectedItem Is Nothing Then
                    OB = C_ONE_O.SelectedItem.Tag
                End If
                If OB Is Nothing Then
                    OB = ""
                End If
                TItem.CommandText = "INSERT INTO SYS_FORMULA_LIST_TREE(FID,SOFIELD,SAFIELD,OBFIELD,AD,SEQ) VALUES(@FID,@SOFIELD,@SAFIELD,@OBFIELD,@AD,1)"
                TItem.CommandType = DbCommandType.Text
                TItem.Parameters.AddWithValue("@FID", T_Name.Tag & "")
                TItem.Parameters.AddWithValue("@SAFIELD", C_ONE.Text & "")
                TItem.Parameters.AddWithValue("@AD", C_ONE_D.SelectedItem.Tag & "")
                ' The parameters are bound by name, so their order here does not have to match the
                ' column order in the INSERT.
                TItem.Parameters.AddWithValue("@SOFIELD", C_ONE.SelectedItem.Tag)
                TItem.Parameters.AddWithValue("@OBFIELD", OB)
                CmdB.Transaction.Add(TItem)
            End If
            If C_TWO.Text <> "" Then
                TItem = New TransactionItem
                Dim OB As String = ""
                If Not C_TWO_O.SelectedItem Is Nothing Then
                    OB = C_TWO_O.SelectedItem.Tag
                End If
                If OB Is Nothing Then
                    OB = ""
                End If
                TItem.CommandText = "INSERT INTO SYS_FORMULA_LIST_TREE(FID,SOFIELD,SAFIELD,OBFIELD,AD,SEQ) VALUES(@FID,@SOFIELD,@SAFIELD,@OBFIELD,@AD,2)"
                TItem.CommandType = DbCommandType.Text
                TItem.Parameters.AddWithValue("@FID", T_Name.Tag & "")
                TItem.Parameters.AddWithValue("@SAFIELD", C_TWO.Text & "")
                TItem.Parameters.AddWithValue("@AD", C_TWO_D.SelectedItem.Tag & "")
                TItem.Parameters.AddWithValue("@SOFIELD", C_TWO.SelectedItem.Tag)
                TItem.Parameters.AddWithValue("@OBFIELD", OB)
                CmdB.Transaction.Add(TItem)
            End If
            Dim CE As DbCommandExecuteResult = CmdB.Execute
            ' A database error reported by Execute returns False with code E4053. Exceptions
            ' raised while building the commands, such as a missing SelectedItem on C_ONE or a
            ' direction combo, are caught below with code E4054.
            If CE.ErrMsg <> "" Then
                C1.WPF.C1MessageBox.Show(CE.ErrMsg, MsgT3 + "E4053", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                Return False
            End If
            Return True
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 + "E4054", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub B_Cancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles B_Cancel.Click
        C_ListType.IsDropDownOpen = False
    End Sub

    Private Sub ViewID_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ViewID.Click

        If FormulaList.SelectedIndex = -1 Then
            Return
        End If
        ' The row is read from the grid's rows at the selected index, and its FID is the value
        ' displayed.
        Dim GGR As DataRow = FormulaList.Rows(FormulaList.SelectedIndex).DataItem
        ' Shows the selected formula's FID in a modal window without maximize, minimize or resize
        ' options, centred on screen.
        Dim CW As New C1Window
        Dim PP As New Prompt
        CW.Style = CType(Application.Current.Resources("C1WindowStyle"), Style)
        CW.Header = MsgT1
        PP.W = CW
        PP.BT = "表间公式ID:"
        PP.NR = GGR.Item("FID")
        CW.Content = PP
        CW.ShowMaximizeButton = False
        CW.ShowMinimizeButton = False
        CW.IsResizable = False
        CW.CenterOnScreen()
        CW.ShowModal()
    End Sub
    ''' <summary>
    ''' Closes the drop-down if it is open. Otherwise it opens it, clears the status text and
    ''' rebuilds the combos with LoadType, between the AnalyticalFormula(True) and
    ''' AnalyticalFormula(False) calls, in that order.
    ''' </summary>
    Private Sub TextBlock_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If C_ListType.IsDropDownOpen = True Then
            C_ListType.IsDropDownOpen = False
        Else
            C_ListType.IsDropDownOpen = True
            T_STATE.Text = ""
            AnalyticalFormula(True)
            Call LoadType()
            AnalyticalFormula(False)
        End If
    End Sub
    Private Sub C_ListSet_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If C_ListSet.IsDropDownOpen = True Then
            C_ListSet.IsDropDownOpen = False
        Else
            C_ListSet.IsDropDownOpen = True
        End If
    End Sub

    Private Sub B_Set_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles B_Set.Click
        ' Clearing both levels resets the header to black and empties FT, so LoadType preselects
        ' nothing next time.
        If C_ONE.Text = "" And C_TWO.Text = "" Then
            Dim HHT As TextBlock = CType(C_ListType.Header, TextBlock)
            HHT.Foreground = New SolidColorBrush(Media.Color.FromArgb(255, 0, 0, 0))
            FT.Rows.Clear()
        Else
            ' Level two needs level one. Two equal non-empty levels are refused with a status
            ' message, and the drop-down stays open so the user can correct them.
            If C_ONE.Text = "" And C_TWO.Text <> "" Then
                T_STATE.Text = "一级分类没有设置，不能保存！"
                Return
            End If
            If C_ONE.Text = C_TWO.Text Then
                T_STATE.Text = "二级分类不能与一级分类相同！"
                Return
            End If
            ' The current texts are kept in the Tags, where LoadType restores them when the
            ' drop-down is rebuilt.
            C_ONE.Tag = C_ONE.Text
            C_TWO.Tag = C_TWO.Text
            C_ONE_O.Tag = C_ONE_O.Text
            C_TWO_O.Tag = C_TWO_O.Text
        End If
        C_ListType.IsDropDownOpen = False
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked, but acts only when the box ends unchecked. It then
    ''' resets the list-window options to fixed defaults, with width and height set to their maxima.
    ''' </summary>
    Private Sub IsListSet_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles IsListSet.Checked, IsListSet.Unchecked
        If IsListSet.IsChecked = False Then
            T_ListW.Value = T_ListW.Maximum
            T_ListH.Value = T_ListH.Maximum
            IsListMax.IsChecked = True
            IsListOK.IsChecked = False
            IsListCancel.IsChecked = True
            IsListAll.IsChecked = True
            IsListIME.IsChecked = True
            IsListBS.IsChecked = False
            IsListAdd.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Clears the selections and the stored Tags together. Without the Tag reset, LoadType would
    ''' put the old texts back.
    ''' </summary>
    Private Sub B_Clear_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles B_Clear.Click
        C_ONE.SelectedIndex = -1
        C_TWO.SelectedIndex = -1
        C_ONE_O.SelectedIndex = -1
        C_TWO_O.SelectedIndex = -1
        C_ONE.Tag = Nothing
        C_TWO.Tag = Nothing
        C_ONE_O.Tag = Nothing
        C_TWO_O.Tag = Nothing
    End Sub

    ''' <summary>
    ''' The arrow glyph in the button's content is the only record of the layout state. The field
    ''' list and condition box trade height while their total stays 389, as 100 plus 289 or 273 plus
    ''' 116. The label and button move down by 173 to follow.
    ''' </summary>
    Private Sub TQ_Max_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles TQ_Max.Click
        If TQ_Max.Content = "△" Then
            TQ_Max.Content = "▽"
            TQ_FieldList.Height = 100
            TQ_WZ.Margin = New Thickness(5, 139, 0, 0)
            TQ_Max.Margin = New Thickness(0, 137, 3, 0)
            TQ_FormulaWhere.Height = 289
            TQ_FormulaWhere.Margin = New Thickness(2, 155, 3, 0)
        Else
            TQ_Max.Content = "△"
            TQ_FieldList.Height = 273
            TQ_WZ.Margin = New Thickness(5, 312, 0, 0)
            TQ_Max.Margin = New Thickness(0, 310, 3, 0)
            TQ_FormulaWhere.Height = 116
            TQ_FormulaWhere.Margin = New Thickness(2, 328, 3, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same toggle for the list grid. The heights always add up to 388, as 100 plus 288 or 276 plus
    ''' 112.
    ''' </summary>
    Private Sub LB_Max_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles LB_Max.Click
        If LB_Max.Content = "△" Then
            LB_Max.Content = "▽"
            ListGrid.Height = 100
            LB_WZ.Margin = New Thickness(3, 140, 0, 0)
            LB_Max.Margin = New Thickness(0, 137, -1, 0)
            LB_FormulaWhere.Height = 288
            LB_FormulaWhere.Margin = New Thickness(2, 156, -2, 0)
        Else
            LB_Max.Content = "△"
            ListGrid.Height = 276
            LB_WZ.Margin = New Thickness(3, 316, 0, 0)
            LB_Max.Margin = New Thickness(0, 313, -1, 0)
            LB_FormulaWhere.Height = 112
            LB_FormulaWhere.Margin = New Thickness(2, 332, -2, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same toggle for the row-field list. The heights add up to 426 in both states, as 100 plus
    ''' 326 or 310 plus 116.
    ''' </summary>
    Private Sub HX_Max_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles HX_Max.Click
        If HX_Max.Content = "△" Then
            HX_Max.Content = "▽"
            HX_FieldList.Height = 100
            HX_WZ.Margin = New Thickness(5, 102, 0, 0)
            HX_Max.Margin = New Thickness(0, 100, 3, 0)
            HX_FormulaWhere.Height = 326
            HX_FormulaWhere.Margin = New Thickness(2, 118, 3, 0)
        Else
            HX_Max.Content = "△"
            HX_FieldList.Height = 310
            HX_WZ.Margin = New Thickness(5, 312, 0, 0)
            HX_Max.Margin = New Thickness(0, 310, 2, 0)
            HX_FormulaWhere.Height = 116
            HX_FormulaWhere.Margin = New Thickness(2, 328, 3, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same toggle for the formula text. The heights add up to 408 in both states, as 100 plus 308
    ''' or 273 plus 135.
    ''' </summary>
    Private Sub SQL_Max_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SQL_Max.Click
        If SQL_Max.Content = "△" Then
            SQL_Max.Content = "▽"
            FormulaContent.Height = 100
            SQL_WZ.Margin = New Thickness(5, 102, 0, 0)
            SQL_Max.Margin = New Thickness(0, 101, 3, 0)
            FormulaWhere.Height = 308
            FormulaWhere.Margin = New Thickness(2, 120, 3, 0)
        Else
            SQL_Max.Content = "△"
            FormulaContent.Height = 273
            SQL_WZ.Margin = New Thickness(5, 275, 0, 0)
            SQL_Max.Margin = New Thickness(0, 274, 3, 0)
            FormulaWhere.Height = 135
            FormulaWhere.Margin = New Thickness(2, 293, 3, 0)
        End If
    End Sub

    ''' <summary>
    ''' When a drop-down inside a grid cell gets focus, TQ_FieldList selects that cell's row. The
    ''' selection is skipped when GIX1 already equals that row index.
    ''' </summary>
    Private Sub TQ_FieldListDD_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim CurrentCell As DataGridCellPresenter = CType(CType(sender, C1DropDown).Parent, DataGridCellPresenter)
        If GIX1 <> CurrentCell.Row.Index Then
            TQ_FieldList.SelectedIndex = CurrentCell.Row.Index
        End If
    End Sub
End Class
