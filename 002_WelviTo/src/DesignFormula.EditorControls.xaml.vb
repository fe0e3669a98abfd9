' Edits inter-table formula settings: it copies a formula with its child rows, moves entries
' between ListNot and ListHas, reacts to the formula-type buttons and switches toolbar buttons per
' tab. The copy queues several INSERT ... SELECT statements on CmdB and runs them with one Execute
' call, then reloads through LoadAllData(2). The move buttons and most type handlers follow one
' order: change the UI state, call SetTableList, and only when it returns True refresh dependent
' lists through SetCDField, SetHXField or SetLocalList. Most type handlers act only while B_Edit's
' caption is "取消" (Cancel).
Imports System.Windows
Imports System.Data.Wpf.Sqlite
Imports Newtonsoft.Json
Imports SpreadsheetGear
Imports C1.WPF
Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Duplicates the selected formula under a new GUID FID. The header row always gets SEQ 1000,
    ''' ISSHARE '0' and a name ending in '_副本'. Fill rows are copied only for types 1–4, list and
    ''' tree rows only for type 5, and table aliases always.
    ''' </summary>
    Private Sub CopyCurrentFormula()
        ' Refuses to copy while X is True, with a warning that the formula is being edited.
        If X Then
            C1MessageBox.Show("表间公式处于编辑状态，不能复制！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        If FormulaList.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择被复制的表间公式！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return
        End If
        ' The selected row's FID is the source key in the WHERE clause of every INSERT below.
        Dim CopyFID As String = FormulaList.SelectedItem.Item("FID").ToString
        Dim FID As String
        ' The fresh GUID string becomes the copy's FID, which links every copied child row to the
        ' new header.
        Dim RID = System.Guid.NewGuid
        FID = RID.ToString
        ' The control's Tag is written as RID into the header, fill and list rows; tree and table
        ' rows carry no RID.
        Dim ZRID As String = Tag
        Call ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        ' Each statement is queued as a TransactionItem in CmdB.Transaction, and all of them run
        ' in the single Execute call further down.
        CmdB.ExecuteType = DbExecuteType.Transaction
        Dim T As New TransactionItem
        ' Both branches append '_副本' to the name, so "Sales" becomes "Sales_副本". The VerID = 1
        ' branch joins strings with the standard SQL || operator, and the other branch uses +.
        If VerID = 1 Then
            T.CommandText = "INSERT INTO SYS_FORMULA SELECT '" & FID & "' AS FID,'" & ZRID & "' AS RID,1000 AS SEQ,FORMULANAME || '_副本' AS FORMULANAME,ISENABLE,FORMULATYPE,FORMULACONTENT,FORMULAWHERE,FILLTABLE,EXECADD,EXECEDIT,EXECVIEW,EXECCHANGE,EXECMANAGE,EXECSAVE,EXECDEL,DELETEROW,BUTTON,ISCLEARALL,ISCLEARFILL,'0' AS ISSHARE,EXECSAVETYPE,ISDISTINCT,WHERESITE,ISFILLDETAIL,ISSQL,FORMULAREMARK,ISFLOW,FLOWNODES,COLUMNSORT,ISPROCEDURE,ISTOP,ISGROUP,ISCOLSUM,ISROWSUM,ISMS,LISTWC,EXECSUBMIT,ISTEMPTABLE,ISCLEARMATCH,ISSINGLE,ISPREVIEW,ISUL,VC,VM,VN,EXECBACK FROM SYS_FORMULA WHERE FID='" & CopyFID & "'"
        Else
            T.CommandText = "INSERT INTO SYS_FORMULA SELECT '" & FID & "' AS FID,'" & ZRID & "' AS RID,1000 AS SEQ,FORMULANAME+'_副本' AS FORMULANAME,ISENABLE,FORMULATYPE,FORMULACONTENT,FORMULAWHERE,FILLTABLE,EXECADD,EXECEDIT,EXECVIEW,EXECCHANGE,EXECMANAGE,EXECSAVE,EXECDEL,DELETEROW,BUTTON,ISCLEARALL,ISCLEARFILL,'0' AS ISSHARE,EXECSAVETYPE,ISDISTINCT,WHERESITE,ISFILLDETAIL,ISSQL,FORMULAREMARK,ISFLOW,FLOWNODES,COLUMNSORT,ISPROCEDURE,ISTOP,ISGROUP,ISCOLSUM,ISROWSUM,ISMS,LISTWC,EXECSUBMIT,ISTEMPTABLE,ISCLEARMATCH,ISSINGLE,ISPREVIEW,ISUL,VC,VM,VN,EXECBACK FROM SYS_FORMULA WHERE FID='" & CopyFID & "'"
        End If

        T.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(T)

        ' These are Nullable(Of Boolean). A Nothing value compared "= True" gives Nothing, which
        ' OrElse treats as not true, so an indeterminate box never triggers the fill copy.
        Dim YF10 As Nullable(Of Boolean) = FormulaType1.IsChecked
        Dim YF20 As Nullable(Of Boolean) = FormulaType2.IsChecked
        Dim YF30 As Nullable(Of Boolean) = FormulaType3.IsChecked
        Dim YF40 As Nullable(Of Boolean) = FormulaType4.IsChecked

        If YF10 = True OrElse YF20 = True OrElse YF30 = True OrElse YF40 = True Then
            T = New TransactionItem
            If VerID = 1 Then
                ' This branch sets ID itself: the table's current maximum (0 when it is empty) plus
                ' each copied row's place, so the rows get 1, 2, ... above it. The other branch
                ' leaves ID to the database.
                T.CommandText = "INSERT INTO SYS_FORMULA_FILL(ID,RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) SELECT (SELECT CASE WHEN MAX(ID) IS NULL THEN 0 ELSE MAX(ID) END FROM SYS_FORMULA_FILL) + ROW_NUMBER() OVER (ORDER BY ID),'" & ZRID & "' AS RID,'" & FID & "' AS FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY FROM SYS_FORMULA_FILL WHERE FID='" & CopyFID & "' ORDER BY ID"
            Else
                ' Here the database assigns ID, and the source rows are read in ID order.
                T.CommandText = "INSERT INTO SYS_FORMULA_FILL(RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) SELECT '" & ZRID & "' AS RID,'" & FID & "' AS FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY FROM SYS_FORMULA_FILL WHERE FID='" & CopyFID & "' ORDER BY ID"
            End If
            T.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(T)

        End If
        ' Only type 5 copies list rows and their tree settings.
        If FormulaType5.IsChecked = True Then
            T = New TransactionItem
            If VerID = 1 Then
                ' Uses the same ID scheme as the fill copy. If SYS_FORMULA_LIST's largest ID is 40
                ' and the source has three rows, the copies get 41, 42 and 43 in source ID order.
                T.CommandText = "INSERT INTO SYS_FORMULA_LIST(ID,RID,FID,SOURCE,SOURCEALIAS,ORDERBY,FILLFIELD,CHAGEFIELD,HIDEFIELD,DEFAULTRETURN,ISBOOL,ISIMAGE,FIELDFORMAT) SELECT (SELECT CASE WHEN MAX(ID) IS NULL THEN 0 ELSE MAX(ID) END FROM SYS_FORMULA_LIST) + ROW_NUMBER() OVER (ORDER BY ID),'" & ZRID & "' AS RID,'" & FID & "' AS FID,SOURCE,SOURCEALIAS,ORDERBY,FILLFIELD,CHAGEFIELD,HIDEFIELD,DEFAULTRETURN,ISBOOL,ISIMAGE,FIELDFORMAT FROM SYS_FORMULA_LIST WHERE FID='" & CopyFID & "'"
            Else
                T.CommandText = "INSERT INTO SYS_FORMULA_LIST(RID,FID,SOURCE,SOURCEALIAS,ORDERBY,FILLFIELD,CHAGEFIELD,HIDEFIELD,DEFAULTRETURN,ISBOOL,ISIMAGE,FIELDFORMAT) SELECT '" & ZRID & "' AS RID,'" & FID & "' AS FID,SOURCE,SOURCEALIAS,ORDERBY,FILLFIELD,CHAGEFIELD,HIDEFIELD,DEFAULTRETURN,ISBOOL,ISIMAGE,FIELDFORMAT FROM SYS_FORMULA_LIST WHERE FID='" & CopyFID & "'"
            End If
            T.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(T)
            T = New TransactionItem
            ' Tree rows are copied with only the new FID substituted; every other column keeps the
            ' source values.
            T.CommandText = "INSERT INTO SYS_FORMULA_LIST_TREE(FID,SOFIELD,SAFIELD,OBFIELD,AD,SEQ) SELECT '" & FID & "' AS FID,SOFIELD,SAFIELD,OBFIELD,AD,SEQ FROM SYS_FORMULA_LIST_TREE WHERE FID='" & CopyFID & "'"
            T.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(T)
        End If
        T = New TransactionItem
        ' Table aliases are copied for every formula type, because this item is queued outside any
        ' type check.
        T.CommandText = "INSERT INTO SYS_FORMULA_TABLE(FID,TABLEALIAS,TABLENAME) SELECT '" & FID & "' AS FID,TABLEALIAS,TABLENAME FROM SYS_FORMULA_TABLE WHERE FID='" & CopyFID & "'"
        T.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(T)
        Dim ER As DbCommandExecuteResult = CmdB.Execute()
        ' A non-empty ErrMsg shows error E4024 and returns before LoadAllData, so the list is not
        ' refreshed.
        If ER.ErrMsg <> "" Then
            C1MessageBox.Show(ER.ErrMsg, MsgT3 & "E4024", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return
        End If
        ' Reloads after a successful copy so the new '_副本' formula appears in FormulaList.
        LoadAllData(2)
    End Sub


    ''' <summary>
    ''' Moves the selected ListNot entry to the end of ListHas. It builds a new ListBoxItem with the
    ''' same Content and Tag, because a WPF element cannot sit in two lists at once.
    ''' </summary>
    Private Sub B_Move1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Move1.Click

        Dim I As New Controls.ListBoxItem
        If ListNot.SelectedItem IsNot Nothing Then
            I.Content = ListNot.SelectedItem.Content
            I.Tag = ListNot.SelectedItem.Tag
            ListHas.Items.Add(I)
            ListNot.Items.RemoveAt(ListNot.SelectedIndex)
            '-----------------------------------
            If SetTableList() = True Then
                If FormulaType8.IsChecked = True Then
                    Call SetCDField(1)
                Else
                    If ListHas.Items.Count = 1 Then
                        Call SetHXField(1)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves every ListNot entry to the front of ListHas. It walks from the last index down: with
    ''' three items it visits indexes 2, 1 and 0. Inserting each at position 0 keeps the original
    ''' order, and removing from the end keeps the remaining indexes valid.
    ''' </summary>
    Private Sub B_Move2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Move2.Click
        Dim C1 As Integer = ListNot.Items.Count
        For I1 As Integer = 1 To C1
            Dim ST As New Controls.ListBoxItem
            ST.Content = ListNot.Items(C1 - I1).Content
            ST.Tag = ListNot.Items(C1 - I1).Tag
            ListHas.Items.Insert(0, ST)
            ListNot.Items.RemoveAt(C1 - I1)
        Next
        ' After a move-all, ListHas.Items.Count is 1 only when a single entry went into an empty
        ' ListHas.
        If SetTableList() = True Then
            If FormulaType8.IsChecked = True Then
                Call SetCDField(1)
            Else
                If ListHas.Items.Count = 1 Then
                    Call SetHXField(1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected ListHas entry back to the end of ListNot. Outside type 8, SetHXField(2)
    ''' runs only when this empties ListHas.
    ''' </summary>
    Private Sub B_Move3_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Move3.Click
        Dim I As New Controls.ListBoxItem
        If ListHas.SelectedItem IsNot Nothing Then
            I.Content = ListHas.SelectedItem.Content
            I.Tag = ListHas.SelectedItem.Tag
            ListNot.Items.Add(I)
            ListHas.Items.RemoveAt(ListHas.SelectedIndex)
            '-------------------------------------------
            If SetTableList() = True Then
                If FormulaType8.IsChecked = True Then
                    Call SetCDField(2)
                Else
                    If ListHas.Items.Count = 0 Then Call SetHXField(2)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors B_Move2_Click in the other direction, putting all ListHas entries back at the front
    ''' of ListNot in their original order.
    ''' </summary>
    Private Sub B_Move4_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Move4.Click
        Dim C4 As Integer = ListHas.Items.Count
        For I4 As Integer = 1 To C4
            Dim ST As New Controls.ListBoxItem
            ST.Content = ListHas.Items(C4 - I4).Content
            ST.Tag = ListHas.Items(C4 - I4).Tag
            ListNot.Items.Insert(0, ST)
            ListHas.Items.RemoveAt(C4 - I4)
        Next
        If SetTableList() = True Then
            If FormulaType8.IsChecked = True Then
                Call SetCDField(2)
            Else
                ' ListHas is always empty after this loop, so outside type 8 SetHXField(2) runs
                ' whenever SetTableList returns True.
                If ListHas.Items.Count = 0 Then Call SetHXField(2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Type 1 is the only type handler that checks B_Edit for Nothing. It skips SetTableList and
    ''' keeps the FormulaContent and FormulaWhere text.
    ''' </summary>
    Private Sub FormulaType1_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles FormulaType1.Checked
        If IsNothing(B_Edit) = False Then
            If B_Edit.Content = "取消" Then
                Call FillSet(1)
                Call SetLocalList()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Type 2 clears the content and condition text unconditionally, without consulting
    ''' SetTableList.
    ''' </summary>
    Private Sub FormulaType2_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles FormulaType2.Checked
        If B_Edit.Content = "取消" Then
            Call FillSet(2)
            Call SetLocalList()
            FormulaContent.Text = ""
            FormulaWhere.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Types 3, 4 and 6 clear the text and refresh the local list only when SetTableList returns
    ''' True.
    ''' </summary>
    Private Sub FormulaType3_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles FormulaType3.Checked
        If B_Edit.Content = "取消" Then
            Call FillSet(3)
            If SetTableList() = True Then
                Call SetLocalList()
                FormulaContent.Text = ""
                FormulaWhere.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hooked to Click rather than Checked, so it runs on every click of FormulaType4, whatever
    ''' state the click leaves it in.
    ''' </summary>
    Private Sub FormulaType4_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles FormulaType4.Click
        If B_Edit.Content = "取消" Then
            Call FillSet(4)
            If SetTableList() = True Then
                Call SetLocalList()
                FormulaContent.Text = ""
                FormulaWhere.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Type 5 first fills the list from T_Name.Tag, then applies FillSet(5), and finally forces
    ''' ExecAdd and ExecEdit on.
    ''' </summary>
    Private Sub FormulaType5_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles FormulaType5.Checked
        If B_Edit.Content = "取消" Then
            Call FillList(T_Name.Tag)
            Call FillSet(5)
            Call SetLocalList()
            ExecAdd.IsChecked = True
            ExecEdit.IsChecked = True
        End If
    End Sub

    Private Sub FormulaType6_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles FormulaType6.Checked
        If B_Edit.Content = "取消" Then
            Call FillSet(6)
            If SetTableList() = True Then
                Call SetLocalList()
                FormulaContent.Text = ""
                FormulaWhere.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Type 8 has no B_Edit guard, so it runs on every click. It also refreshes SetCDField(1) after
    ''' SetLocalList.
    ''' </summary>
    Private Sub FormulaType8_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles FormulaType8.Click
        Call FillSet(8)
        If SetTableList() = True Then
            Call SetLocalList()
            Call SetCDField(1)
            FormulaContent.Text = ""
            FormulaWhere.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Only the first selected FI tab in this chain is applied. The FI1 branch leaves B_AddList and
    ''' B_DelList as the previous tab set them. FI6 hides every button and is the only tab that
    ''' disables TVI1.
    ''' </summary>
    Private Sub TabControl2_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles TabControl2.SelectionChanged
        If FI1.IsSelected = True Then
            B_0.Visibility = System.Windows.Visibility.Visible
            B_SQL.Visibility = System.Windows.Visibility.Collapsed
            B_Alias.Visibility = System.Windows.Visibility.Collapsed
            B_Up.Visibility = System.Windows.Visibility.Visible
            B_Down.Visibility = System.Windows.Visibility.Visible
            TVI1.IsEnabled = True
        ElseIf FI0.IsSelected = True Then
            B_0.Visibility = System.Windows.Visibility.Collapsed
            B_SQL.Visibility = System.Windows.Visibility.Visible
            B_Alias.Visibility = System.Windows.Visibility.Visible
            B_Up.Visibility = System.Windows.Visibility.Collapsed
            B_Down.Visibility = System.Windows.Visibility.Collapsed
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed
            TVI1.IsEnabled = True
        ElseIf FI2.IsSelected = True Then
            B_0.Visibility = System.Windows.Visibility.Visible
            B_SQL.Visibility = System.Windows.Visibility.Collapsed
            B_Alias.Visibility = System.Windows.Visibility.Collapsed
            B_Up.Visibility = System.Windows.Visibility.Visible
            B_Down.Visibility = System.Windows.Visibility.Visible
            B_AddList.Visibility = System.Windows.Visibility.Visible
            B_DelList.Visibility = System.Windows.Visibility.Visible
            TVI1.IsEnabled = True
        ElseIf FI3.IsSelected = True Then
            B_0.Visibility = System.Windows.Visibility.Visible
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed
            B_SQL.Visibility = System.Windows.Visibility.Collapsed
            B_Alias.Visibility = System.Windows.Visibility.Collapsed
            B_Up.Visibility = System.Windows.Visibility.Collapsed
            B_Down.Visibility = System.Windows.Visibility.Collapsed
            TVI1.IsEnabled = True
        ElseIf FI4.IsSelected = True Then
            B_0.Visibility = System.Windows.Visibility.Visible
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed
            B_SQL.Visibility = System.Windows.Visibility.Collapsed
            B_Alias.Visibility = System.Windows.Visibility.Collapsed
            B_Up.Visibility = System.Windows.Visibility.Collapsed
            B_Down.Visibility = System.Windows.Visibility.Collapsed
            TVI1.IsEnabled = True
        ElseIf FI5.IsSelected = True Then
            B_0.Visibility = System.Windows.Visibility.Visible
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed
            B_SQL.Visibility = System.Windows.Visibility.Collapsed
            B_Alias.Visibility = System.Windows.Visibility.Collapsed
            B_Up.Visibility = System.Windows.Visibility.Collapsed
            B_Down.Visibility = System.Windows.Visibility.Collapsed
            TVI1.IsEnabled = True
        ElseIf FI6.IsSelected = True Then
            B_0.Visibility = System.Windows.Visibility.Collapsed
            B_AddList.Visibility = System.Windows.Visibility.Collapsed
            B_DelList.Visibility = System.Windows.Visibility.Collapsed
            B_SQL.Visibility = System.Windows.Visibility.Collapsed
            B_Alias.Visibility = System.Windows.Visibility.Collapsed
            B_Up.Visibility = System.Windows.Visibility.Collapsed
            B_Down.Visibility = System.Windows.Visibility.Collapsed
            TVI1.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' The selected item's TabIndex acts as a flag: 1 unchecks FillTable, and any other value
    ''' checks it. SetTQField then runs. With no selection, nothing changes.
    ''' </summary>
    Private Sub T_FillTable_SelectedItemChanged(sender As Object, e As PropertyChangedEventArgs(Of Object)) Handles T_FillTable.SelectedItemChanged
        If IsNothing(T_FillTable.SelectedItem) = False Then
            If T_FillTable.SelectedItem.TabIndex = 1 Then
                FillTable.IsChecked = False
            Else
                FillTable.IsChecked = True
            End If
            Call SetTQField()
        End If
    End Sub


    ''' <summary>
    ''' When checked, the SQL tab FI0 is shown and selected, along with TabItem1. When unchecked,
    ''' FI0 is hidden and a tab is chosen from the checked type: 1 gives FI1, 2–4 give FI3, 5 gives
    ''' FI2, 6 gives FI5 and 8 gives FI4. If no type is checked, no tab is selected here.
    ''' </summary>
    Private Sub IsSQL_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsSQL.Click

        If IsSQL.IsChecked = True Then
            FI0.Visibility = System.Windows.Visibility.Visible
            FI0.IsSelected = True
            TabItem1.IsSelected = True
        Else
            FI0.Visibility = System.Windows.Visibility.Collapsed
            FI0.IsSelected = False
            If FormulaType1.IsChecked = True Then
                FI1.IsSelected = True
            ElseIf FormulaType2.IsChecked = True Then
                FI3.IsSelected = True
            ElseIf FormulaType3.IsChecked = True Then
                FI3.IsSelected = True
            ElseIf FormulaType4.IsChecked = True Then
                FI3.IsSelected = True
            ElseIf FormulaType5.IsChecked = True Then
                FI2.IsSelected = True
            ElseIf FormulaType6.IsChecked = True Then
                FI5.IsSelected = True
            ElseIf FormulaType8.IsChecked = True Then
                FI4.IsSelected = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies IsLock's Nullable check state into FIELDLOCK of every TQ row, using zero-based
    ''' indexes I1 - 1. An empty TQ leaves nothing to change.
    ''' </summary>
    Private Sub IsLock_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles IsLock.Click
        Dim I As Integer = TQ.Rows.Count
        For I1 As Integer = 1 To I
            TQ.Rows(I1 - 1)("FIELDLOCK") = IsLock.IsChecked
        Next
    End Sub

    ''' <summary>
    ''' B_SQL and B_Alias both call AnalyticalFormula and differ only in its argument, True here and
    ''' False for B_Alias.
    ''' </summary>
    Private Sub B_SQL_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_SQL.Click
        Call AnalyticalFormula(True)
    End Sub


    Private Sub B_Alias_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Alias.Click
        Call AnalyticalFormula(False)
    End Sub

End Class
