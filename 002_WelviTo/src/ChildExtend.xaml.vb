' Edits the extension records kept in SYS_REPORT_EXTEND for one report, whose key is held in
' Me.Tag and stored as RID. A TYPE 0 row holds the extension button's name and enabled flag, and
' TYPE 1 rows are menu formulas ordered by SEQ, each with messages, a verify script and an exec
' script. Loading reads every row for the RID, moves the first TYPE 0 row into the header fields
' and binds the rest to the grid. The caption of B_Edit ("编辑" when idle, "取消" while editing) is
' the only edit-state flag, and each button handler branches on it. Each database call first
' resets the shared CmdB with ClearCmdB, and saving or deleting ends by calling the Loaded handler
' again to reload.
Imports System.Data.Wpf.Sqlite
Imports System.Windows

Public Class ChildExtend
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' Rows for this report, minus the header row removed at load, in grid order; moves reorder it
    ''' in memory and the idle save writes its SEQ values back.
    ''' </summary>
    Dim T As DataTable
    ''' <summary>
    ''' Index of the last selected grid row, kept so a reload selects the same position again.
    ''' </summary>
    Dim S As Integer
    ''' <summary>
    ''' Which text box last had focus (1 to 5), used by the variable menu to decide where to insert;
    ''' 0 means none yet.
    ''' </summary>
    Dim F As Integer

    Private Sub ChildExtend_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The handler is called directly later to reload, so unhooking it here stops a later
        ' Loaded event from running the load again.
        RemoveHandler Me.Loaded, AddressOf ChildExtend_Loaded
        Call ClearCmdB()
        ' Quotes are doubled because RID is built into the SQL text; ordering by TYPE then SEQ
        ' puts the TYPE 0 header row before the formulas.
        CmdB.CommandText = "SELECT * FROM SYS_REPORT_EXTEND WHERE RID='" + QuoteText(Me.Tag) + "' ORDER BY TYPE,SEQ"
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        Dim R As DbCommandExecuteResult = CmdB.Execute
        If R.ErrMsg = "" Then
            T = R.ReaderResult
            ' Only the first TYPE 0 row is taken as the header; if none exists the header fields
            ' keep their current values.
            Dim ExtRows = T.Rows.Where(Function(Row) Row("TYPE") = 0)
            If ExtRows.Count > 0 Then
                Me.ISExtEnable.IsChecked = ExtRows(0)("ISENABLE")
                Me.T_ExtName.Text = ExtRows(0)("NAME")
                ' Removing the header row makes grid indexes match T.Rows indexes, which the
                ' selection and move handlers rely on.
                T.Rows.Remove(ExtRows(0))
            End If
            Me.FormulaList.ItemsSource = T
            ' After a delete the list can be shorter than S; in that case nothing is selected.
            If S < T.Rows.Count Then
                Me.FormulaList.SelectedIndex = S
            End If
            R.ReaderResult = Nothing
            GC.Collect()
        Else
            ' A failed load leaves nothing to edit, so the window W is closed.
            C1.WPF.C1MessageBox.Show(R.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            W.Close()
        End If
    End Sub

    Private Sub FormulaList_SelectionChanged(sender As Object, e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs) Handles FormulaList.SelectionChanged
        ' SelectedIndex is -1 after B_New clears the selection or the grid is rebound, and then
        ' the fields must not be overwritten.
        If Me.FormulaList.SelectedIndex < 0 Then Exit Sub
        Try
            ' Fields are cleared first so that, if reading a column throws, they show blanks
            ' rather than the previous row's values.
            Me.T_Name.Tag = ""
            Me.T_Name.Text = ""
            Me.T_Seq.Value = 10
            Me.IsEnable.IsChecked = True
            Me.VERIFYMSG1.Text = ""
            Me.VERIFYMSG2.Text = ""
            Me.COMPLETEMSG.Text = ""
            Me.VERIFYSQL.Text = ""
            Me.EXECSQL.Text = ""
            S = Me.FormulaList.SelectedIndex
            ' The row ID is kept in T_Name.Tag; B_Save inserts when Tag is Nothing and updates by
            ' this ID otherwise.
            Me.T_Name.Tag = T.Rows(Me.FormulaList.SelectedIndex)("ID")
            Me.T_Name.Text = T.Rows(Me.FormulaList.SelectedIndex)("NAME")
            Me.T_Seq.Value = T.Rows(Me.FormulaList.SelectedIndex)("SEQ")
            Me.IsEnable.IsChecked = T.Rows(Me.FormulaList.SelectedIndex)("ISENABLE")
            Me.VERIFYMSG1.Text = T.Rows(Me.FormulaList.SelectedIndex)("VERIFYMSG1")
            Me.VERIFYMSG2.Text = T.Rows(Me.FormulaList.SelectedIndex)("VERIFYMSG2")
            Me.COMPLETEMSG.Text = T.Rows(Me.FormulaList.SelectedIndex)("COMPLETEMSG")
            Me.VERIFYSQL.Text = T.Rows(Me.FormulaList.SelectedIndex)("VERIFYSQL")
            Me.EXECSQL.Text = T.Rows(Me.FormulaList.SelectedIndex)("EXECSQL")
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub B_New_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_New.Click
        ' A new formula can only start from the idle state; it enters the same edit state as
        ' B_Edit.
        If B_Edit.Content = "编辑" Then
            Me.FormulaList.IsEnabled = False
            Me.TA.IsEnabled = True
            Me.T_Name.IsEnabled = True
            Me.T_Seq.IsEnabled = True
            Me.IsEnable.IsEnabled = True
            B_Edit.Content = "取消"
            '生成新的顺序
            Call ClearCmdB()
            ' MAX covers every row of the report, including the header row whose SEQ is 0.
            ' Example: formulas at 10, 20 and 30 give 40; with only the header, MAX is 0 and the
            ' next step gives 10.
            CmdB.CommandText = "SELECT MAX(SEQ) FROM SYS_REPORT_EXTEND WHERE RID='" + QuoteText(Me.Tag) + "'"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim R As DbCommandExecuteResult = CmdB.Execute
            Dim seq As Integer = 0
            If R.ErrMsg = "" Then
                ' MAX over no rows returns a single NULL row, which is treated as an empty list
                ' and starts at 10. If the query fails, seq stays 0.
                If R.ReaderResult.Rows.Count = 0 OrElse R.ReaderResult.Rows(0)(0) Is Nothing OrElse IsDBNull(R.ReaderResult.Rows(0)(0)) Then
                    seq = 10
                Else
                    seq = (R.ReaderResult.Rows(0)(0) + 10)
                End If
            End If
            ' Nothing, not an empty string, is what makes B_Save take the insert path.
            Me.T_Name.Tag = Nothing
            Me.T_Name.Text = ""
            Me.T_Seq.Value = seq
            Me.IsEnable.IsChecked = True
            Me.VERIFYMSG1.Text = ""
            Me.VERIFYMSG2.Text = ""
            Me.COMPLETEMSG.Text = ""
            Me.VERIFYSQL.Text = ""
            Me.EXECSQL.Text = ""
            ' Clearing the selection keeps the blank form, because SelectionChanged exits early at
            ' -1.
            Me.FormulaList.SelectedIndex = -1
        Else
            C1.WPF.C1MessageBox.Show("编辑状态不能新建！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub B_Edit_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Edit.Click
        ' The button toggles the state. Leaving edit mode only locks the fields again and does not
        ' restore the values typed into them.
        If Me.B_Edit.Content = "编辑" Then
            If Me.FormulaList.SelectedItem Is Nothing Then
                C1.WPF.C1MessageBox.Show("没有选择菜单，不能编辑！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            Me.FormulaList.IsEnabled = False
            Me.TA.IsEnabled = True
            Me.T_Name.IsEnabled = True
            Me.T_Seq.IsEnabled = True
            Me.IsEnable.IsEnabled = True
            Me.B_Edit.Content = "取消"
        Else
            Me.B_Edit.Content = "编辑"
            Me.FormulaList.IsEnabled = True
            Me.TA.IsEnabled = False
            Me.T_Name.IsEnabled = False
            Me.T_Seq.IsEnabled = False
            Me.IsEnable.IsEnabled = False
        End If
    End Sub

    Private Sub B_Del_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Del.Click
        ' Deleting is only offered when idle; the confirmation dialog calls P02 with the chosen
        ' button.
        If Me.B_Edit.Content = "编辑" Then
            If Me.FormulaList.SelectedIndex = -1 Then
                C1.WPF.C1MessageBox.Show("没有选择删除的菜单！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            C1.WPF.C1MessageBox.Show("是否要删除选中的菜单？", MsgT1, C1.WPF.C1MessageBoxButton.YesNo, C1.WPF.C1MessageBoxIcon.Question, AddressOf P02)
        Else
            C1.WPF.C1MessageBox.Show("编辑状态不能删除！", MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
    End Sub

    Private Sub B_GridUp_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_GridUp.Click
        If B_Edit.Content = "取消" Then
            C1.WPF.C1MessageBox.Show("报表扩展处于编辑状态，不能移动！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If Me.FormulaList.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show("请选择需要上移的行！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If Me.FormulaList.SelectedIndex = 0 Then
            C1.WPF.C1MessageBox.Show("已经是第一行，不能上移！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            Exit Sub
        Else
            ' The selected DataRow is taken out and put back one place higher, and the grid is
            ' then rebound to show the new order.
            Dim T1 As Integer = Me.FormulaList.SelectedIndex
            Dim R As DataRow = Me.T.Rows(Me.FormulaList.SelectedIndex)
            Me.T.Rows.RemoveAt(T1)
            Me.T.Rows.Insert(T1 - 1, R)
            Me.FormulaList.ItemsSource = Nothing
            Me.FormulaList.ItemsSource = Me.T.Rows
            ' Keeps the moved row selected so it can be moved again; the new order is saved only
            ' by the idle branch of B_Save.
            FormulaList.SelectedIndex = T1 - 1
            Call GenerateSEQ()
        End If
    End Sub

    Private Sub B_GridDown_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_GridDown.Click
        If B_Edit.Content = "取消" Then
            C1.WPF.C1MessageBox.Show("报表扩展处于编辑状态，不能移动！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If Me.FormulaList.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show("请选择需要下移的行！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The last index is Rows.Count - 1, which is the grid's last row because the header row
        ' was removed at load.
        If Me.FormulaList.SelectedIndex = Me.T.Rows.Count - 1 Then
            C1.WPF.C1MessageBox.Show("已经是最后一行，不能下移！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            Exit Sub
        Else
            Dim T1 As Integer = Me.FormulaList.SelectedIndex
            Dim R As DataRow = Me.T.Rows(Me.FormulaList.SelectedIndex)
            Me.T.Rows.RemoveAt(T1)
            ' Mirrors the move up with the target index one place lower; GenerateSEQ then
            ' renumbers all rows in memory.
            Me.T.Rows.Insert(T1 + 1, R)
            Me.FormulaList.ItemsSource = Nothing
            Me.FormulaList.ItemsSource = Me.T.Rows
            FormulaList.SelectedIndex = T1 + 1
            Call GenerateSEQ()
        End If
    End Sub

    Private Shared Function QuoteText(ByVal Value As Object) As String
        ' Doubling single quotes keeps a value inside a SQL string literal; Convert.ToString turns
        ' Nothing into an empty string.
        Return Convert.ToString(Value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Renumbers SEQ in steps of 10 in the current row order. Example: after moving the third of
    ''' three rows to the top, the rows read 10, 20, 30 from the new top down.
    ''' </summary>
    Private Sub GenerateSEQ()
        For i = 1 To Me.T.Rows.Count
            Me.T.Rows(i - 1)("SEQ") = i * 10
        Next
    End Sub

    Private Sub B_Dictionary_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Dictionary.Click
        ' Opens the Dictionary view in a modal, fixed-size window; nothing is read back from it
        ' here.
        Dim MDIChildren As New C1.WPF.C1Window
        Dim Value As New Dictionary()
        MDIChildren.Style = Application.Current.Resources("C1WindowStyle")
        MDIChildren.Content = Value
        MDIChildren.CenterOnScreen()
        MDIChildren.IsActive = False
        MDIChildren.IsResizable = False
        MDIChildren.ShowMaximizeButton = False
        MDIChildren.ShowMinimizeButton = False
        MDIChildren.Header = "数据字典"
        MDIChildren.HeaderFontSize = 14
        MDIChildren.ShowModal()
    End Sub

    Private Sub VERIFYMSG1_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles VERIFYMSG1.GotFocus
        ' Each text box records its number in F on focus so the variable menu knows where to
        ' insert.
        F = 1
    End Sub

    Private Sub VERIFYMSG2_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles VERIFYMSG2.GotFocus
        F = 2
    End Sub

    Private Sub VERIFYSQL_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles VERIFYSQL.GotFocus
        F = 3
    End Sub

    Private Sub EXECSQL_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles EXECSQL.GotFocus
        F = 4
    End Sub

    Private Sub COMPLETEMSG_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles COMPLETEMSG.GotFocus
        F = 5
    End Sub

    ''' <summary>
    ''' Inserts the clicked menu item's Header at the caret, replacing any selection, in the text
    ''' box F names.
    ''' </summary>
    Private Sub C1MenuList_ItemClick(sender As Object, e As C1.WPF.SourcedEventArgs)
        If B_Edit.Content = "编辑" Then
            C1.WPF.C1MessageBox.Show("不是编辑状态，不能插入变量！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' With F still 0, no text box has had focus and nothing is inserted.
        If F = 1 Then
            Me.VERIFYMSG1.SelectedText = e.Source.Header
        End If
        If F = 2 Then
            Me.VERIFYMSG2.SelectedText = e.Source.Header
        End If
        If F = 3 Then
            Me.VERIFYSQL.SelectedText = e.Source.Header
        End If
        If F = 4 Then
            Me.EXECSQL.SelectedText = e.Source.Header
        End If
        If F = 5 Then
            Me.COMPLETEMSG.SelectedText = e.Source.Header
        End If
    End Sub

    Private Sub B_Save_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Save.Click
        ' The header name is checked on both save paths, even when only a formula is being saved.
        If Me.T_ExtName.Text = "" Then
            C1.WPF.C1MessageBox.Show("按钮名称不能为空！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim Item As TransactionItem
        ' When idle, saving writes the header row and the current grid order; when editing, it
        ' writes only the edited formula.
        If Me.B_Edit.Content = "编辑" Then
            '保存按钮名称
            Call ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Transaction
            Dim ISENABLE As String
            ' The header flag is sent as "1" or "0", while the formula path passes the checkbox
            ' value itself.
            If Me.ISExtEnable.IsChecked = True Then ISENABLE = "1" Else ISENABLE = "0"
            Item = New TransactionItem
            ' Upsert of the header row: it is updated if one exists for the RID, otherwise it is
            ' inserted with SEQ 0 so it sorts ahead of every formula.
            Item.CommandText = "IF EXISTS (SELECT ID FROM SYS_REPORT_EXTEND WHERE RID=@RID AND TYPE = 0) " & _
                                "UPDATE SYS_REPORT_EXTEND SET ISENABLE=@ISENABLE,NAME=@NAME WHERE RID=@RID AND TYPE = 0 " & _
                                "ELSE " & _
                                " INSERT INTO SYS_REPORT_EXTEND(ID,SEQ,RID,NAME,ISENABLE,TYPE) VALUES(NEWID(),0,@RID,@NAME,@ISENABLE,0)"
            Item.CommandType = DbCommandType.Text
            Item.Parameters.Clear()
            Item.Parameters.AddWithValue("@RID", Me.Tag)
            Item.Parameters.AddWithValue("@ISENABLE", ISENABLE)
            Item.Parameters.AddWithValue("@NAME", Me.T_ExtName.Text)
            CmdB.Transaction.Add(Item)
            '需要更新所有行的顺序
            For i = 1 To Me.T.Rows.Count
                Item = New TransactionItem
                Item.CommandText = "UPDATE SYS_REPORT_EXTEND SET SEQ=@SEQ,ISENABLE=@ISENABLE,NAME=@NAME WHERE ID=@ID"
                Item.CommandType = DbCommandType.Text
                Item.Parameters.Clear()
                Item.Parameters.AddWithValue("@SEQ", Me.T.Rows(i - 1)("SEQ"))
                Item.Parameters.AddWithValue("@ISENABLE", Me.T.Rows(i - 1)("ISENABLE"))
                Item.Parameters.AddWithValue("@NAME", Me.T.Rows(i - 1)("NAME").ToString())
                Item.Parameters.AddWithValue("@ID", Me.T.Rows(i - 1)("ID").ToString())
                CmdB.Transaction.Add(Item)
            Next
            '保存菜单顺序
            Dim R As DbCommandExecuteResult = CmdB.Execute
            If R.ErrMsg <> "" Then
                C1.WPF.C1MessageBox.Show(R.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Else
                C1.WPF.C1MessageBox.Show("保存设置完成，报表界面刷新分组后更新！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            End If
            ' Reloads whether or not the save worked, so the grid shows what the database holds
            ' and any unsaved reorder is dropped.
            Call ChildExtend_Loaded(Me, New RoutedEventArgs())
            Exit Sub
        End If
        ' The formula path requires a menu name and an exec script; the verify script and the
        ' messages may be empty.
        If Me.T_Name.Text = "" Then
            C1.WPF.C1MessageBox.Show("菜单不能为空！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If Me.EXECSQL.Text = "" Then
            C1.WPF.C1MessageBox.Show("执行脚本不能为空！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Call ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        Item = New TransactionItem
        Item.CommandType = DbCommandType.Text
        ' A new ID is made on the client, so the insert needs no read-back and later saves update
        ' this row.
        If Me.T_Name.Tag Is Nothing Then
            Me.T_Name.Tag = Guid.NewGuid.ToString
            Item.CommandText = "INSERT INTO SYS_REPORT_EXTEND(ID,SEQ,RID,NAME,ISENABLE,TYPE,VERIFYMSG1,VERIFYMSG2,COMPLETEMSG,VERIFYSQL,EXECSQL) " & _
                                        "VALUES(@ID,@SEQ,@RID,@NAME,@ISENABLE,@TYPE,@VERIFYMSG1,@VERIFYMSG2,@COMPLETEMSG,@VERIFYSQL,@EXECSQL)"
        Else
            Item.CommandText = "UPDATE SYS_REPORT_EXTEND SET ID=@ID,SEQ=@SEQ,RID=@RID,NAME=@NAME,ISENABLE=@ISENABLE,TYPE=@TYPE,VERIFYMSG1=@VERIFYMSG1," & _
                               "VERIFYMSG2=@VERIFYMSG2,COMPLETEMSG=@COMPLETEMSG,VERIFYSQL=@VERIFYSQL,EXECSQL=@EXECSQL WHERE ID=@ID"
        End If
        Item.Parameters.Clear()
        Item.Parameters.AddWithValue("@ID", Me.T_Name.Tag)
        Item.Parameters.AddWithValue("@SEQ", Me.T_Seq.Value)
        Item.Parameters.AddWithValue("@RID", Me.Tag)
        Item.Parameters.AddWithValue("@NAME", Me.T_Name.Text)
        Item.Parameters.AddWithValue("@ISENABLE", Me.IsEnable.IsChecked)
        ' Rows saved here are always stored as TYPE 1, which keeps them apart from the TYPE 0
        ' header row.
        Item.Parameters.AddWithValue("@TYPE", 1)
        Item.Parameters.AddWithValue("@VERIFYMSG1", Me.VERIFYMSG1.Text)
        Item.Parameters.AddWithValue("@VERIFYMSG2", Me.VERIFYMSG2.Text)
        Item.Parameters.AddWithValue("@COMPLETEMSG", Me.COMPLETEMSG.Text)
        Item.Parameters.AddWithValue("@VERIFYSQL", Me.VERIFYSQL.Text)
        Item.Parameters.AddWithValue("@EXECSQL", Me.EXECSQL.Text)
        CmdB.Transaction.Add(Item)
        Dim V As DbCommandExecuteResult = CmdB.Execute
        If V.ErrMsg = "" Then
            C1.WPF.C1MessageBox.Show("保存公式完成！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            ' Leaves the edit state only after success; on failure the form stays editable with
            ' its input kept.
            Me.B_Edit.Content = "编辑"
            Me.FormulaList.IsEnabled = True
            Me.TA.IsEnabled = False
            Me.T_Name.IsEnabled = False
            Me.T_Seq.IsEnabled = False
            Me.IsEnable.IsEnabled = False
            ' The reload selects index S again, so the saved row stays selected unless SEQ changed
            ' its position.
            Call ChildExtend_Loaded(Me, New RoutedEventArgs())
        Else
            C1.WPF.C1MessageBox.Show(V.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub P02(ByVal Type As Integer)
        ' Type is the button chosen in the confirmation dialog; any answer other than Yes does
        ' nothing.
        If Type = MessageBoxResult.Yes Then
            Call ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Transaction
            Dim Item As New TransactionItem
            ' Filtering on both RID and ID keeps the delete within this report's rows.
            Item.CommandText = "DELETE FROM SYS_REPORT_EXTEND WHERE RID=@RID AND ID=@ID"
            Item.CommandType = DbCommandType.Text
            Item.Parameters.Clear()
            Item.Parameters.AddWithValue("@RID", Me.Tag)
            Item.Parameters.AddWithValue("@ID", Me.FormulaList.SelectedItem("ID").ToString())
            CmdB.Transaction.Add(Item)
            Dim R As DbCommandExecuteResult = CmdB.Execute
            If R.ErrMsg = "" Then
                C1.WPF.C1MessageBox.Show("删除菜单完成！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                ' S still holds the deleted row's index, so the reload selects the row that moved
                ' up into that position, if there is one.
                Call ChildExtend_Loaded(Me, New RoutedEventArgs())
            Else
                C1.WPF.C1MessageBox.Show(R.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

End Class
