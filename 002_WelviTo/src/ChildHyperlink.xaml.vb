' Edits the HYPERLINK value of the row selected in grid G, through a dialog hosted in window W. On
' load, the control reads the stored value and checks the matching mode radio button. It then
' fills five template combo boxes from SYS_TEMPLATE. Choosing a template loads its tables from
' SYS_TABLE, and choosing a table loads its fields from SYS_VIEW_TABLEFIELD; at each step the item
' named by the stored value is reselected. The parsed value is kept in HT, HV and HTS so these
' cascading handlers can reselect without re-reading the row. OK validates the slots and writes
' back either a '|'-separated list of 'template,table,field,mode,key' entries or a fixed marker
' for the Add and Mail modes; Clear writes an empty string and Cancel writes nothing.
Imports C1.WPF

Partial Public Class ChildHyperlink
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Window hosting this control. The OK, Cancel and Clear handlers close it as their last step,
    ''' and the Loaded handler detaches itself from its Loaded event, so it has to be set before the
    ''' control is shown.
    ''' </summary>
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' Grid whose selected row carries the HYPERLINK value that is read on load and written by OK
    ''' and Clear. The handlers expect G.SelectedItem to be a row whenever they run.
    ''' </summary>
    Public G As C1.WPF.DataGrid.C1DataGrid
    ''' <summary>
    ''' HT is the raw HYPERLINK text, HV holds its '|'-separated entries, and HTS holds the
    ''' ','-split parts of one entry. HT is assigned only in the Loaded handler. While HT is empty,
    ''' no handler reads HV, which stays Nothing when the row had no value. HTS is reused as scratch
    ''' by every handler and is re-split right before each use, so no handler depends on what
    ''' another left there.
    ''' </summary>
    Private HT As String, HV() As String, HTS() As String

    ''' <summary>
    ''' Closes W without writing anything to the grid row.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub

    ''' <summary>
    ''' Builds the row's HYPERLINK value. View or Edit yields one entry per filled slot, joined by
    ''' '|', in the form 'templateRID,tableName,fieldName,mode,key', with mode 3 for View and 2 for
    ''' Edit. Add writes '0,0,0,1'. Any other state, including no radio checked, writes '0,0,0,4'.
    ''' Any validation failure shows a warning and returns before the row is written, leaving the
    ''' window open.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        ' Only View and Edit build entries from the slots; the other modes skip all validation and
        ' write a marker.
        If R_View.IsChecked = True Or R_Edit.IsChecked = True Then
            ' MType carries its own surrounding commas, so placing it between the field tag and
            ' the key yields the fourth and fifth parts. For example, ',2,' turns 'F_B' and 'abc'
            ' into '...,F_B,2,abc'.
            Dim MType As String = ""
            If R_Edit.IsChecked = True Then
                MType = ",2,"
            ElseIf R_View.IsChecked = True Then
                MType = ",3,"
            End If
            ' Slot checks run in a fixed order: first whether nothing is selected at all, then,
            ' for slots 1 to 5, a missing table before a missing field. Only the first problem
            ' found is reported. A slot whose template is unselected is skipped entirely, even if
            ' its table or field combo holds a selection.
            If TemplateName1.SelectedIndex = -1 And TemplateName2.SelectedIndex = -1 And TemplateName3.SelectedIndex = -1 And TemplateName4.SelectedIndex = -1 And TemplateName5.SelectedIndex = -1 Then
                C1MessageBox.Show("至少请选择一个模板名称！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName1.SelectedIndex <> -1 And TableName1.SelectedIndex = -1 Then
                C1MessageBox.Show("模板1没有选择链接表名！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName1.SelectedIndex <> -1 And FieldName1.SelectedIndex = -1 Then
                C1MessageBox.Show("模板1没有选择链接字段！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName2.SelectedIndex <> -1 And TableName2.SelectedIndex = -1 Then
                C1MessageBox.Show("模板2没有选择链接表名！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName2.SelectedIndex <> -1 And FieldName2.SelectedIndex = -1 Then
                C1MessageBox.Show("模板2没有选择链接字段！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName3.SelectedIndex <> -1 And TableName3.SelectedIndex = -1 Then
                C1MessageBox.Show("模板3没有选择链接表名！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName3.SelectedIndex <> -1 And FieldName3.SelectedIndex = -1 Then
                C1MessageBox.Show("模板3没有选择链接字段！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName4.SelectedIndex <> -1 And TableName4.SelectedIndex = -1 Then
                C1MessageBox.Show("模板4没有选择链接表名！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName4.SelectedIndex <> -1 And FieldName4.SelectedIndex = -1 Then
                C1MessageBox.Show("模板4没有选择链接字段！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName5.SelectedIndex <> -1 And TableName5.SelectedIndex = -1 Then
                C1MessageBox.Show("模板5没有选择链接表名！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf TemplateName5.SelectedIndex <> -1 And FieldName5.SelectedIndex = -1 Then
                C1MessageBox.Show("模板5没有选择链接字段！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' HYPER is built slot by slot. The first filled slot starts it and later ones are
            ' appended after '|', so empty slots leave no gaps. Example: slots 2 and 4 filled in
            ' Edit mode with template RIDs 7 and 9 give '7,T_A,F_B,2,abc|9,T_C,F_D,2,xyz'. On
            ' reload these become entries 0 and 1 and fill slots 1 and 2.
            Dim HYPER As String = ""
            ' Slot 1 can only ever start HYPER, so it has no key check of its own here; its key is
            ' tested once a later slot is appended.
            If TemplateName1.SelectedIndex <> -1 Then
                HYPER = TemplateName1.SelectedItem.Tag + "," + TableName1.SelectedItem.Tag + "," + FieldName1.SelectedItem.Tag + MType + FieldKey1.Text
            End If
            If TemplateName2.SelectedIndex <> -1 Then
                If HYPER = "" Then
                    HYPER = TemplateName2.SelectedItem.Tag + "," + TableName2.SelectedItem.Tag + "," + FieldName2.SelectedItem.Tag + MType + FieldKey2.Text
                Else
                    HYPER = HYPER + "|" + TemplateName2.SelectedItem.Tag + "," + TableName2.SelectedItem.Tag + "," + FieldName2.SelectedItem.Tag + MType + FieldKey2.Text
                    ' Keys are required only once a second entry is appended. A lone filled slot
                    ' may have an empty key, but as soon as two or more are filled, every filled
                    ' slot up to the current one must have a key, checked lowest slot first.
                    ' Reaching this Else means HYPER was non-empty, so slot 1 is the slot already
                    ' filled.
                    If TemplateName1.SelectedIndex <> -1 And FieldKey1.Text = "" Then
                        C1MessageBox.Show("模板1没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf FieldKey2.Text = "" Then
                        C1MessageBox.Show("模板2没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If
            End If
            If TemplateName3.SelectedIndex <> -1 Then
                If HYPER = "" Then
                    HYPER = TemplateName3.SelectedItem.Tag + "," + TableName3.SelectedItem.Tag + "," + FieldName3.SelectedItem.Tag + MType + FieldKey3.Text
                Else
                    HYPER = HYPER + "|" + TemplateName3.SelectedItem.Tag + "," + TableName3.SelectedItem.Tag + "," + FieldName3.SelectedItem.Tag + MType + FieldKey3.Text
                    ' Same rule for slot 3: every earlier filled slot, and slot 3 itself, needs a
                    ' key. If slot 3 is only the second filled slot, for example after slot 1
                    ' alone, the earlier slot's key is checked here for the first time.
                    If TemplateName1.SelectedIndex <> -1 And FieldKey1.Text = "" Then
                        C1MessageBox.Show("模板1没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf TemplateName2.SelectedIndex <> -1 And FieldKey2.Text = "" Then
                        C1MessageBox.Show("模板2没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf FieldKey3.Text = "" Then
                        C1MessageBox.Show("模板3没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If
            End If
            If TemplateName4.SelectedIndex <> -1 Then
                If HYPER = "" Then
                    HYPER = TemplateName4.SelectedItem.Tag + "," + TableName4.SelectedItem.Tag + "," + FieldName4.SelectedItem.Tag + MType + FieldKey4.Text
                Else
                    HYPER = HYPER + "|" + TemplateName4.SelectedItem.Tag + "," + TableName4.SelectedItem.Tag + "," + FieldName4.SelectedItem.Tag + MType + FieldKey4.Text
                    ' Slot 4 repeats the key check over slots 1 to 4. With only slots 1 and 4
                    ' filled, this is the first point where either key is tested.
                    If TemplateName1.SelectedIndex <> -1 And FieldKey1.Text = "" Then
                        C1MessageBox.Show("模板1没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf TemplateName2.SelectedIndex <> -1 And FieldKey2.Text = "" Then
                        C1MessageBox.Show("模板2没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf TemplateName3.SelectedIndex <> -1 And FieldKey3.Text = "" Then
                        C1MessageBox.Show("模板3没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf FieldKey4.Text = "" Then
                        C1MessageBox.Show("模板4没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If
            End If
            If TemplateName5.SelectedIndex <> -1 Then
                If HYPER = "" Then
                    HYPER = TemplateName5.SelectedItem.Tag + "," + TableName5.SelectedItem.Tag + "," + FieldName5.SelectedItem.Tag + MType + FieldKey5.Text
                Else
                    HYPER = HYPER + "|" + TemplateName5.SelectedItem.Tag + "," + TableName5.SelectedItem.Tag + "," + FieldName5.SelectedItem.Tag + MType + FieldKey5.Text
                    ' Slot 5 completes the key rule over all five slots. Its entry has already
                    ' been appended to HYPER, but nothing reaches the row unless every check
                    ' passes.
                    If TemplateName1.SelectedIndex <> -1 And FieldKey1.Text = "" Then
                        C1MessageBox.Show("模板1没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf TemplateName2.SelectedIndex <> -1 And FieldKey2.Text = "" Then
                        C1MessageBox.Show("模板2没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf TemplateName3.SelectedIndex <> -1 And FieldKey3.Text = "" Then
                        C1MessageBox.Show("模板3没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf TemplateName4.SelectedIndex <> -1 And FieldKey4.Text = "" Then
                        C1MessageBox.Show("模板4没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    ElseIf FieldKey5.Text = "" Then
                        C1MessageBox.Show("模板5没有录入关键字！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If
            End If
            ' Reached only after every check passed; the whole value replaces the row's previous
            ' HYPERLINK in one assignment.
            G.SelectedItem.Item("HYPERLINK") = HYPER
        ElseIf R_Add.IsChecked = True Then
            G.SelectedItem.Item("HYPERLINK") = "0,0,0,1"
        Else
            ' Reached when neither View, Edit nor Add is checked, which means R_Mail or no radio
            ' at all. On load, the fourth part '4' falls through to the Else branch and checks
            ' R_Mail.
            G.SelectedItem.Item("HYPERLINK") = "0,0,0,4"
        End If
        ' Runs after any of the three writes; the validation exits above return before it, keeping
        ' the dialog open for correction.
        W.Close()
    End Sub

    ''' <summary>
    ''' Restores the dialog from the stored value and fills the template lists. The Items.Count
    ''' guard limits the body to a single successful run, because success adds items to
    ''' TemplateName1. If the query fails or returns no rows, the list stays empty and a later
    ''' Loaded runs the body again.
    ''' </summary>
    Private Sub ChildHyperlink_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Detaches this method from W's Loaded event, so that, if it was also attached there, W
        ' does not run it again; the Handles clause on Me.Loaded is unaffected.
        RemoveHandler W.Loaded, AddressOf ChildHyperlink_Loaded
        If TemplateName1.Items.Count <= 0 Then
            ' A Nothing value sets HT to empty and leaves HV unset. An empty string also gives an
            ' empty HT. In both cases no radio is checked and nothing is preselected.
            If G.SelectedItem.Item("HYPERLINK") IsNot Nothing Then
                HT = G.SelectedItem.Item("HYPERLINK").ToString
                ' HV is split before the emptiness test. Split on an empty string still returns
                ' one empty element, but the handlers read HV only while HT is non-empty.
                HV = Split(HT, "|")
                If HT <> "" Then
                    HTS = Split(HV(0), ",")
                    ' The mode is read only from the first entry's fourth part, since OK writes
                    ' the same mode into every entry: '3' is View, '2' is Edit and '1' is Add.
                    If HTS(3) = "3" Then
                        R_View.IsChecked = True
                    ElseIf HTS(3) = "2" Then
                        R_Edit.IsChecked = True
                    ElseIf HTS(3) = "1" Then
                        R_Add.IsChecked = True
                    Else
                        ' Any other fourth part, including the '4' written for Mail, checks
                        ' R_Mail.
                        R_Mail.IsChecked = True
                    End If
                End If
            Else
                ' HV is left unset in this case; every later reader tests HT first.
                HT = ""
            End If
            ' Add and Mail carry no template data, so the combos are disabled, matching the R_Add
            ' and R_Mail click handlers. View, Edit and the no-radio case leave them as they are.
            If R_Add.IsChecked = True Or R_Mail.IsChecked = True Then
                TemplateName1.IsEnabled = False
                TableName1.IsEnabled = False
                FieldName1.IsEnabled = False
                TemplateName2.IsEnabled = False
                TableName2.IsEnabled = False
                FieldName2.IsEnabled = False
                TemplateName3.IsEnabled = False
                TableName3.IsEnabled = False
                FieldName3.IsEnabled = False
                TemplateName4.IsEnabled = False
                TableName4.IsEnabled = False
                FieldName4.IsEnabled = False
                TemplateName5.IsEnabled = False
                TableName5.IsEnabled = False
                FieldName5.IsEnabled = False
            End If
            Try
                ' ClearCmdB is called before each use of the shared CmdB, whose text, command type
                ' and execute type are then set for a reader query.
                Call ClearCmdB()
                ' Each template row gives a display name and its RID. The RID becomes the combo
                ' item's Tag and is what OK writes as an entry's first part.
                CmdB.CommandText = "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE ORDER BY TEMPLATENAME "
                CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
                CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
                Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
                Dim DT As System.Data.Wpf.Sqlite.DataTable
                ' An empty ErrMsg is the success signal. A non-empty one is shown as an error and
                ' leaves the lists empty, while thrown exceptions go to the Catch below.
                If CER.ErrMsg = "" Then
                    DT = CER.ReaderResult
                    ' Drops CER's reference to the table once DT holds it.
                    CER.ReaderResult = Nothing
                    ' One-based loop over zero-based rows; with no rows it does not run and the
                    ' lists stay empty.
                    For i As Integer = 1 To DT.Rows.Count
                        ' Five separate items are built per row because a WPF item can belong to
                        ' only one items control, so one template item cannot be shared across the
                        ' five combo boxes.
                        Dim CCBI As New C1ComboBoxItem
                        CCBI.Content = DT.Rows(i - 1)("TEMPLATENAME")
                        CCBI.Tag = DT.Rows(i - 1)("RID")
                        Dim CCBI2 As New C1ComboBoxItem
                        CCBI2.Content = DT.Rows(i - 1)("TEMPLATENAME")
                        CCBI2.Tag = DT.Rows(i - 1)("RID")
                        Dim CCBI3 As New C1ComboBoxItem
                        CCBI3.Content = DT.Rows(i - 1)("TEMPLATENAME")
                        CCBI3.Tag = DT.Rows(i - 1)("RID")
                        Dim CCBI4 As New C1ComboBoxItem
                        CCBI4.Content = DT.Rows(i - 1)("TEMPLATENAME")
                        CCBI4.Tag = DT.Rows(i - 1)("RID")
                        Dim CCBI5 As New C1ComboBoxItem
                        CCBI5.Content = DT.Rows(i - 1)("TEMPLATENAME")
                        CCBI5.Tag = DT.Rows(i - 1)("RID")
                        ' For each stored entry j, the item for combo j+1 is marked selected when
                        ' the entry's template RID matches this row. Only entries 0 to 4 have a
                        ' branch, so any beyond the fifth are ignored. Each key box is set from
                        ' its entry's fifth part on every row pass, rewriting the same text each
                        ' time. An entry with fewer than five parts leaves its key box unchanged.
                        If HT <> "" Then
                            For j As Integer = 0 To HV.Length - 1
                                HTS = Split(HV(j), ",")
                                If j = 0 Then
                                    If HTS(0) = DT.Rows(i - 1)("RID") Then
                                        CCBI.IsSelected = True
                                    End If
                                    If HTS.Length >= 5 Then
                                        FieldKey1.Text = HTS(4)
                                    End If
                                ElseIf j = 1 Then
                                    If HTS(0) = DT.Rows(i - 1)("RID") Then
                                        CCBI2.IsSelected = True
                                    End If
                                    If HTS.Length >= 5 Then
                                        FieldKey2.Text = HTS(4)
                                    End If
                                ElseIf j = 2 Then
                                    If HTS(0) = DT.Rows(i - 1)("RID") Then
                                        CCBI3.IsSelected = True
                                    End If
                                    If HTS.Length >= 5 Then
                                        FieldKey3.Text = HTS(4)
                                    End If
                                ElseIf j = 3 Then
                                    If HTS(0) = DT.Rows(i - 1)("RID") Then
                                        CCBI4.IsSelected = True
                                    End If
                                    If HTS.Length >= 5 Then
                                        FieldKey4.Text = HTS(4)
                                    End If
                                ElseIf j = 4 Then
                                    If HTS(0) = DT.Rows(i - 1)("RID") Then
                                        CCBI5.IsSelected = True
                                    End If
                                    If HTS.Length >= 5 Then
                                        FieldKey5.Text = HTS(4)
                                    End If
                                End If
                            Next
                        End If
                        ' Items are added after their IsSelected flag has been set from the stored
                        ' entries.
                        TemplateName1.Items.Add(CCBI)
                        TemplateName2.Items.Add(CCBI2)
                        TemplateName3.Items.Add(CCBI3)
                        TemplateName4.Items.Add(CCBI4)
                        TemplateName5.Items.Add(CCBI5)
                    Next
                Else
                    ' Query errors use the MsgT3 caption with an error icon, unlike the MsgT2
                    ' warnings used for validation.
                    C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
            ' Requests a full garbage collection after the lists are filled; every query handler
            ' in this class ends the same way.
            GC.Collect()
        End If
    End Sub

    ''' <summary>
    ''' Clears the link entirely. The empty string makes the next load check no radio and preselect
    ''' nothing.
    ''' </summary>
    Private Sub ClaerButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClaerButton.Click
        G.SelectedItem.Item("HYPERLINK") = ""
        W.Close()
    End Sub

    ''' <summary>
    ''' Reloads slot 1's table list for the selected template. Items show TABLEALIAS, carry
    ''' TABLENAME in Tag, and are ordered by SEQ. When a stored value exists, the table named by
    ''' entry 0's second part is preselected. TableName1_SelectedItemChanged then loads fields for
    ''' whichever table ends up selected.
    ''' </summary>
    Private Sub TemplateName1_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TemplateName1.SelectedItemChanged
        ' Clearing first means a template change never leaves the previous template's tables in
        ' the list.
        TableName1.Items.Clear()
        Try
            Call ClearCmdB()
            ' Single quotes in the RID are doubled so the value stays inside the quoted SQL
            ' literal.
            CmdB.CommandText = "SELECT TABLENAME,TABLEALIAS FROM SYS_TABLE WHERE RID='" + Replace(CStr(TemplateName1.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                ' Without a stored value, every table is added unselected and the user picks one.
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("TABLEALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("TABLENAME")
                    If HT <> "" Then
                        ' HV.Length >= 1 always holds when HT is non-empty. The matching guard
                        ' matters in the other slots, where the stored value may have fewer
                        ' entries than the slot number.
                        If HV.Length >= 1 Then
                            HTS = Split(HV(0), ",")
                            ' The stored name is compared even when the user, not the load, picked
                            ' this template. A stored table name that also exists under the newly
                            ' chosen template is therefore selected again.
                            If HTS(1) = DT.Rows(i - 1)("TABLENAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    TableName1.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            ' The slot number is appended to the caption so the message shows which slot's handler
            ' raised the exception.
            C1MessageBox.Show(ex.Message, KBModule.MsgT3 + "1", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Same as slot 1's handler, but for slot 2; it preselects from entry 1 only when the stored
    ''' value has at least two entries.
    ''' </summary>
    Private Sub TemplateName2_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TemplateName2.SelectedItemChanged
        TableName2.Items.Clear()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT TABLENAME,TABLEALIAS FROM SYS_TABLE WHERE RID='" + Replace(CStr(TemplateName2.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("TABLEALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("TABLENAME")
                    If HT <> "" Then
                        If HV.Length >= 2 Then
                            HTS = Split(HV(1), ",")
                            If HTS(1) = DT.Rows(i - 1)("TABLENAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    TableName2.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3 + "2", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Slot 3 version; it preselects from entry 2 when at least three entries are stored.
    ''' </summary>
    Private Sub TemplateName3_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TemplateName3.SelectedItemChanged
        TableName3.Items.Clear()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT TABLENAME,TABLEALIAS FROM SYS_TABLE WHERE RID='" + Replace(CStr(TemplateName3.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("TABLEALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("TABLENAME")
                    If HT <> "" Then
                        If HV.Length >= 3 Then
                            HTS = Split(HV(2), ",")
                            If HTS(1) = DT.Rows(i - 1)("TABLENAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    TableName3.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3 + "3", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Slot 4 version; it preselects from entry 3 when at least four entries are stored.
    ''' </summary>
    Private Sub TemplateName4_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TemplateName4.SelectedItemChanged
        TableName4.Items.Clear()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT TABLENAME,TABLEALIAS FROM SYS_TABLE WHERE RID='" + Replace(CStr(TemplateName4.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("TABLEALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("TABLENAME")
                    If HT <> "" Then
                        If HV.Length >= 4 Then
                            HTS = Split(HV(3), ",")
                            If HTS(1) = DT.Rows(i - 1)("TABLENAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    TableName4.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3 + "4", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Slot 5 version; it preselects from entry 4 only when all five entries are stored.
    ''' </summary>
    Private Sub TemplateName5_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TemplateName5.SelectedItemChanged
        TableName5.Items.Clear()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT TABLENAME,TABLEALIAS FROM SYS_TABLE WHERE RID='" + Replace(CStr(TemplateName5.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("TABLEALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("TABLENAME")
                    If HT <> "" Then
                        If HV.Length >= 5 Then
                            HTS = Split(HV(4), ",")
                            If HTS(1) = DT.Rows(i - 1)("TABLENAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    TableName5.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3 + "5", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Loads slot 1's field list for the chosen template and table from SYS_VIEW_TABLEFIELD. Items
    ''' show FIELDALIAS, carry FIELDNAME in Tag, and are ordered by SEQ. The field named by entry
    ''' 0's third part is preselected.
    ''' </summary>
    Private Sub TableName1_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TableName1.SelectedItemChanged
        FieldName1.Items.Clear()
        ' When the table selection is empty, the handler stops here, after the field list has been
        ' emptied.
        If TableName1.SelectedItem Is Nothing Then Exit Sub
        Try
            Call ClearCmdB()
            ' Filters by both the template RID and the table name, each with single quotes
            ' doubled.
            CmdB.CommandText = "SELECT FIELDNAME,FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE RID='" + Replace(CStr(TemplateName1.SelectedItem.TAG), "'", "''") + "' AND TABLENAME='" + Replace(CStr(TableName1.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("FIELDALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("FIELDNAME")
                    If HT <> "" Then
                        If HV.Length >= 1 Then
                            HTS = Split(HV(0), ",")
                            ' The third part of the stored entry is the field name. A match
                            ' restores the full template, table and field choice for slot 1.
                            If HTS(2) = DT.Rows(i - 1)("FIELDNAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    FieldName1.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Slot 2 field loader; it filters on TemplateName2 and TableName2 and preselects from entry 1
    ''' when at least two entries are stored.
    ''' </summary>
    Private Sub TableName2_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TableName2.SelectedItemChanged
        FieldName2.Items.Clear()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT FIELDNAME,FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE RID='" + Replace(CStr(TemplateName2.SelectedItem.TAG), "'", "''") + "' AND TABLENAME='" + Replace(CStr(TableName2.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("FIELDALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("FIELDNAME")
                    If HT <> "" Then
                        If HV.Length >= 2 Then
                            HTS = Split(HV(1), ",")
                            If HTS(2) = DT.Rows(i - 1)("FIELDNAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    FieldName2.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Slot 3 field loader; it preselects from entry 2 when at least three entries are stored.
    ''' </summary>
    Private Sub TableName3_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TableName3.SelectedItemChanged
        FieldName3.Items.Clear()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT FIELDNAME,FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE RID='" + Replace(CStr(TemplateName3.SelectedItem.TAG), "'", "''") + "' AND TABLENAME='" + Replace(CStr(TableName3.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("FIELDALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("FIELDNAME")
                    If HT <> "" Then
                        If HV.Length >= 3 Then
                            HTS = Split(HV(2), ",")
                            If HTS(2) = DT.Rows(i - 1)("FIELDNAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    FieldName3.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Slot 4 field loader; it preselects from entry 3 when at least four entries are stored.
    ''' </summary>
    Private Sub TableName4_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TableName4.SelectedItemChanged
        FieldName4.Items.Clear()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT FIELDNAME,FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE RID='" + Replace(CStr(TemplateName4.SelectedItem.TAG), "'", "''") + "' AND TABLENAME='" + Replace(CStr(TableName4.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("FIELDALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("FIELDNAME")
                    If HT <> "" Then
                        If HV.Length >= 4 Then
                            HTS = Split(HV(3), ",")
                            If HTS(2) = DT.Rows(i - 1)("FIELDNAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    FieldName4.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Slot 5 field loader; it preselects from entry 4 only when all five entries are stored.
    ''' </summary>
    Private Sub TableName5_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles TableName5.SelectedItemChanged
        FieldName5.Items.Clear()
        Try
            Call ClearCmdB()
            CmdB.CommandText = "SELECT FIELDNAME,FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE RID='" + Replace(CStr(TemplateName5.SelectedItem.TAG), "'", "''") + "' AND TABLENAME='" + Replace(CStr(TableName5.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ "
            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
            Dim CER As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            Dim DT As System.Data.Wpf.Sqlite.DataTable
            If CER.ErrMsg = "" Then
                DT = CER.ReaderResult
                CER.ReaderResult = Nothing
                For i As Integer = 1 To DT.Rows.Count
                    Dim CCBI As New C1ComboBoxItem
                    CCBI.Content = DT.Rows(i - 1)("FIELDALIAS")
                    CCBI.Tag = DT.Rows(i - 1)("FIELDNAME")
                    If HT <> "" Then
                        If HV.Length >= 5 Then
                            HTS = Split(HV(4), ",")
                            If HTS(2) = DT.Rows(i - 1)("FIELDNAME") Then
                                CCBI.IsSelected = True
                            End If
                        End If
                    End If
                    FieldName5.Items.Add(CCBI)
                Next
            Else
                C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Checking Add disables all fifteen combo boxes, and OK then ignores them and writes the fixed
    ''' Add marker. Their selections are kept, so switching back to View or Edit re-enables them
    ''' with the same choices.
    ''' </summary>
    Private Sub R_Add_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R_Add.Click
        If R_Add.IsChecked = True Then
            TemplateName1.IsEnabled = False
            TableName1.IsEnabled = False
            FieldName1.IsEnabled = False
            TemplateName2.IsEnabled = False
            TableName2.IsEnabled = False
            FieldName2.IsEnabled = False
            TemplateName3.IsEnabled = False
            TableName3.IsEnabled = False
            FieldName3.IsEnabled = False
            TemplateName4.IsEnabled = False
            TableName4.IsEnabled = False
            FieldName4.IsEnabled = False
            TemplateName5.IsEnabled = False
            TableName5.IsEnabled = False
            FieldName5.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' View and Edit both re-enable every combo box; the two modes differ only in the mode digit OK
    ''' writes, 3 or 2.
    ''' </summary>
    Private Sub R_View_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R_View.Click
        TemplateName1.IsEnabled = True
        TableName1.IsEnabled = True
        FieldName1.IsEnabled = True
        TemplateName2.IsEnabled = True
        TableName2.IsEnabled = True
        FieldName2.IsEnabled = True
        TemplateName3.IsEnabled = True
        TableName3.IsEnabled = True
        FieldName3.IsEnabled = True
        TemplateName4.IsEnabled = True
        TableName4.IsEnabled = True
        FieldName4.IsEnabled = True
        TemplateName5.IsEnabled = True
        TableName5.IsEnabled = True
        FieldName5.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Edit enables the same fifteen combos as View; OK then writes mode 2 instead of 3 in each
    ''' entry.
    ''' </summary>
    Private Sub R_Edit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R_Edit.Click
        TemplateName1.IsEnabled = True
        TableName1.IsEnabled = True
        FieldName1.IsEnabled = True
        TemplateName2.IsEnabled = True
        TableName2.IsEnabled = True
        FieldName2.IsEnabled = True
        TemplateName3.IsEnabled = True
        TableName3.IsEnabled = True
        FieldName3.IsEnabled = True
        TemplateName4.IsEnabled = True
        TableName4.IsEnabled = True
        FieldName4.IsEnabled = True
        TemplateName5.IsEnabled = True
        TableName5.IsEnabled = True
        FieldName5.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Mail disables the combos like Add. OK has no branch of its own for Mail and writes '0,0,0,4'
    ''' through its final Else.
    ''' </summary>
    Private Sub R_Mail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R_Mail.Click
        If R_Mail.IsChecked = True Then
            TemplateName1.IsEnabled = False
            TableName1.IsEnabled = False
            FieldName1.IsEnabled = False
            TemplateName2.IsEnabled = False
            TableName2.IsEnabled = False
            FieldName2.IsEnabled = False
            TemplateName3.IsEnabled = False
            TableName3.IsEnabled = False
            FieldName3.IsEnabled = False
            TemplateName4.IsEnabled = False
            TableName4.IsEnabled = False
            FieldName4.IsEnabled = False
            TemplateName5.IsEnabled = False
            TableName5.IsEnabled = False
            FieldName5.IsEnabled = False
        End If
    End Sub

End Class
