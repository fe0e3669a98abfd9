Imports System.Windows.Markup
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

''' <summary>
''' Builds eight condition rows (field, operator, value and connector) in ADS and restores the
''' user's saved conditions into them on load. On OK it turns the filled rows into SQL condition
''' text and returns it through W.Tag. At the same time it replaces the saved conditions for this
''' RID and UUID.
''' </summary>
Public Class AdvancedSearch
    ''' <summary>
    ''' Host window. OK and Cancel both close it. OK leaves its result in W.Tag: a string of
    ''' conditions for RTY 1 and 2, or a DataTable for RTY 0.
    ''' </summary>
    Public W As C1.WPF.C1Window
    Public RID As String
    ''' <summary>
    ''' RTY picks one of three paths in Loaded, AddField and OKButton_Click. Any other value builds
    ''' no field choices and leaves W.Tag unset.
    ''' </summary>
    Public RTY As Integer '0为报表，1为普通列表，2为报表
    ''' <summary>
    ''' Used only when RTY is 1. The columns of its OwnerTable become the field choices, and columns
    ''' with a numeric type are treated as numbers. Cancel sets it to Nothing.
    ''' </summary>
    Public RFL As DataRowCollection
    ''' <summary>
    ''' Used only when RTY is 2. Its column names become the field choices and are matched against
    ''' saved FIELD values.
    ''' </summary>
    Public RFO As C1.WPF.DataGrid.DataGridColumnCollection

    ''' <summary>
    ''' Field metadata for RTY 0, one row per selectable field. It fills the field combo and is used
    ''' to check restored fields.
    ''' </summary>
    Private TT As DataTable
    ''' <summary>
    ''' Saved conditions for this RID and UUID, ordered by SEQ. AddField copies row i into UI row i,
    ''' so Loaded must fill it before AddField runs.
    ''' </summary>
    Private TQ As DataTable
    ''' <summary>
    ''' Result for RTY 0. Each row holds a joined table name in TN and that table's condition text
    ''' in TJ, followed by a final MAINTABLE row that holds the full SELECT.
    ''' </summary>
    Private LS As DataTable
    ''' <summary>
    ''' Main table name, read from the second result set. OK reads row 0, so the RTY 0 path needs at
    ''' least one row here.
    ''' </summary>
    Private MT As DataTable

    Private Sub AdvancedSearch_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler makes loading run once. A second Loaded would otherwise append
        ' another eight rows to ADS, because AddField never clears it.
        RemoveHandler Me.Loaded, AddressOf AdvancedSearch_Loaded
        LoadPB.IsIndeterminate = True
        ClearCmdB()
        If RTY = 0 Then
            ' Two statements in one command: the visible fields with DATATYPEID 0, 1, 2, 3 or 5 in
            ' table and field order, then the main table name. They come back as ReaderDataSet(0)
            ' and ReaderDataSet(1).
            SQL = "SELECT TABLENAME,TABLEFIELDALIAS,TABLEFIELDNAME,DATATYPEID,TABLETYPE,FIELDFORMULA FROM SYS_VIEW_TABLEFIELD WHERE RID='" & SqlText(RID) & "' AND ISHIDE='0' AND DATATYPEID IN (0,1,2,3,5)  ORDER BY TABLESEQ,SEQ;"
            SQL = SQL & "SELECT TABLENAME FROM SYS_VIEW_TABLE WHERE RID='" & SqlText(RID) & "'AND TABLETYPE='主表'"
            CmdB.CommandText = SQL
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim DBCR As DbCommandExecuteResult
            DBCR = CmdB.Execute
            If DBCR.ErrMsg = "" Then
                TT = DBCR.ReaderDataSet(0)
                MT = DBCR.ReaderDataSet(1)
                ' The result object is released before collecting, while TT and MT keep their own
                ' references to the tables.
                DBCR.ReaderResult = Nothing
                DBCR = Nothing
                GC.Collect()
            Else
                ' On failure the progress bar is hidden and loading stops, so no rows are built.
                LoadPB.IsIndeterminate = False
                LoadPB.Visibility = Windows.Visibility.Collapsed
                C1.WPF.C1MessageBox.Show(DBCR.ErrMsg, MsgT3 & "E3046", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                Return
            End If
        End If
        ' LS gets its columns for every RTY, but only the RTY 0 branch of OK fills it.
        LS = New DataTable()
        LS.Columns.Add(New DataColumn("TN", GetType(String)))
        LS.Columns.Add(New DataColumn("TJ", GetType(String)))

        '执行子查询，用户设置过的查询条件
        ClearCmdB()
        ' Reads this user's earlier conditions for the same RID. SEQ order lines them up with the
        ' UI rows.
        CmdB.CommandText = "SELECT FIELD,OP,VALUE,LO FROM SYS_USER_QUERY WHERE RID='" & SqlText(RID) & "' AND UUID='" & SqlText(UUID) & "' ORDER BY SEQ"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim DBCR2 As DbCommandExecuteResult
        DBCR2 = CmdB.Execute
        If DBCR2.ErrMsg = "" Then
            ' Unlike the two-set read above, this query returns a single table, taken from
            ' ReaderResult.
            TQ = DBCR2.ReaderResult
            DBCR2.ReaderResult = Nothing
            DBCR2 = Nothing
            GC.Collect()
        Else
            LoadPB.IsIndeterminate = False
            LoadPB.Visibility = Windows.Visibility.Collapsed
            C1.WPF.C1MessageBox.Show(DBCR2.ErrMsg, MsgT3 & "E3047", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return
        End If


        ' False asks AddField to restore TQ into the new rows. B_Clear passes True instead.
        AddField(False)
        LoadPB.IsIndeterminate = False
        LoadPB.Visibility = Windows.Visibility.Collapsed
    End Sub


    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        ' SQL accumulates conditions, so it is reset to keep text from an earlier call out of the
        ' result.
        SQL = ""
        If RTY = 0 Then '对报表的处理，处理条件语句
            Dim MN As String = ""
            Dim JF As String = ""
            Dim JW As String = ""
            Dim JT As String = ""
            ' MN is the bracket-quoted main table name. Every join links its table to MN through
            ' the ID column.
            MN = "[" + MT.Rows(0)("TABLENAME") + "]"
            SQL = "SELECT " & MN & ".[ID] FROM "

            ' JW collects all conditions, JF is the growing FROM clause, and JT holds only the
            ' current row's condition.
            JW = ""
            JF = MN
            JT = ""
            LS.Rows.Clear()

            ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.CommandType = DbCommandType.Text
            ' Saved conditions are replaced as a whole: one DELETE, then one INSERT per filled
            ' row, all run as one transaction after the loop.
            CmdB.ExecuteType = DbExecuteType.Transaction

            Dim TI As New TransactionItem
            TI.CommandText = "DELETE FROM SYS_USER_QUERY WHERE RID='" & SqlText(RID) & "' AND UUID='" & SqlText(UUID) & "'"
            CmdB.Transaction.Add(TI)

            ' Each ADS child is a StackPanel whose children, in AddField's order, are the field
            ' combo, operator combo, value box, connector combo and reset image. The indexes used
            ' here depend on that order.
            For i = 1 To ADS.Children.Count
                Dim SP As StackPanel = ADS.Children(i - 1)
                Dim C1A As C1.WPF.C1ComboBox = SP.Children(0)
                Dim C1B As C1.WPF.C1ComboBox = SP.Children(1)
                Dim C1C As C1.WPF.C1ComboBox = SP.Children(3)
                Dim TB1 As C1.WPF.C1TextBoxBase = SP.Children(2)
                ' Rows with no field selected are skipped: they are neither saved nor added to the
                ' condition.
                If C1A.SelectedIndex > -1 Then
                    ' The Tag is "TABLEFIELDNAME|FIELDFORMULA", and a non-empty formula replaces
                    ' the field name. For example, "T.A|" gives T.A, while "T.A|X*2" gives X*2.
                    Dim TS() As String = Split(C1A.SelectedItem.Tag, "|")
                    Dim F0 As String
                    If TS(1) = "" Then
                        F0 = TS(0)
                    Else
                        F0 = TS(1)
                    End If

                    TI = New TransactionItem
                    ' SEQ is the row position i. Saving rows 1 and 3 stores SEQ 1 and 3, and on
                    ' reload they fill rows 1 and 2 because AddField walks TQ in order.
                    TI.CommandText = "INSERT SYS_USER_QUERY(UUID,RID,FIELD,OP,VALUE,LO,SEQ) VALUES('" + SqlText(UUID) + "','" + SqlText(RID) + "','" + SqlText(C1A.SelectedItem.Content) + "','" + SqlText(C1B.SelectedItem.Content) + "','" + TB1.Text.Replace("'", "''") + "','" + SqlText(C1C.SelectedItem.Content) + "'," + i.ToString + ")"
                    CmdB.Transaction.Add(TI)

                    ' TabIndex carries the data type here: DATATYPEID 1 or 2 is treated as
                    ' numeric. Numeric fields refuse LIKE and require numeric text.
                    If C1A.SelectedItem.TabIndex = 1 Or C1A.SelectedItem.TabIndex = 2 Then
                        If C1B.SelectedItem.Tag = "LIKE" Or C1B.SelectedItem.Tag = "NOT LIKE" Then
                            ' Exit Sub comes before CmdB.Execute, so a rejected row leaves the
                            ' saved conditions untouched and the window open.
                            C1.WPF.C1MessageBox.Show(C1A.SelectedItem.Content + Environment.NewLine + CStr(Application.Current.Resources("C_Search006")), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                        ' An empty value on a numeric field compares against 0. Field A with ">"
                        ' and AND gives "A>0  AND  ".
                        If TB1.Text = "" Then
                            JW = JW + F0 + C1B.SelectedItem.Tag + "0 " + C1C.SelectedItem.Tag + " "
                            JT = F0 + C1B.SelectedItem.Tag + "0 " + C1C.SelectedItem.Tag + " "
                        Else
                            If Not IsNumeric(TB1.Text) Then
                                C1.WPF.C1MessageBox.Show(C1A.SelectedItem.Content + Environment.NewLine + CStr(Application.Current.Resources("C_Search001")), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                                Exit Sub
                            End If

                            ' Numeric text goes in unquoted. A, ">=", "5" and OR give "A>=5  OR
                            ' ".
                            JW = JW + F0 + C1B.SelectedItem.Tag + TB1.Text + " " + C1C.SelectedItem.Tag + " "
                            JT = F0 + C1B.SelectedItem.Tag + TB1.Text + " " + C1C.SelectedItem.Tag + " "
                        End If
                    Else
                        If C1B.SelectedItem.Tag <> "LIKE" And C1B.SelectedItem.Tag <> "NOT LIKE" Then

                            ' Text values are quoted, with any embedded single quotes doubled.
                            JW = JW + F0 + C1B.SelectedItem.Tag + "'" + TB1.Text.Replace("'", "''") + "' " + C1C.SelectedItem.Tag + " "
                            JT = F0 + C1B.SelectedItem.Tag + "'" + TB1.Text.Replace("'", "''") + "' " + C1C.SelectedItem.Tag + " "
                        Else
                            ' LIKE wraps the value in %. B, LIKE and "ab" give "B LIKE'%ab%'  AND
                            ' ".
                            JW = JW + F0 + " " + C1B.SelectedItem.Tag + "'%" + TB1.Text.Replace("'", "''") + "%' " + C1C.SelectedItem.Tag + " "
                            JT = F0 + " " + C1B.SelectedItem.Tag + "'%" + TB1.Text.Replace("'", "''") + "%' " + C1C.SelectedItem.Tag + " "
                        End If
                    End If

                    ' A name of the form Table.Field splits into two parts, with SC(0) as the
                    ' table. If that name is not yet in the FROM text, a LEFT OUTER JOIN on ID is
                    ' added and an LS row is opened for it.
                    Dim SC() As String = Split(TS(0), ".")
                    If InStr(JF, SC(0)) = 0 And SC.Length = 2 Then
                        JF = JF & " LEFT OUTER JOIN " & SC(0) & " ON " & MN & ".[ID]=" & SC(0) & ".[ID] "

                        Dim DR As DataRow = LS.NewRow
                        DR("TN") = SC(0)
                        LS.Rows.Add(DR)
                    End If
                    ' Appends this row's condition to its table's TJ. When no LS row exists for
                    ' the table, as happens when its name was already in the FROM text, nothing is
                    ' added here, though JW still includes the condition.
                    Dim TR = LS.Rows.Where(Function(Row) Row("TN") = SC(0))
                    If TR.Count > 0 Then
                        TR(0)("TJ") = TR(0)("TJ") + JT
                    End If
                End If
            Next

            ' Runs the DELETE and the INSERTs together, now that every row has passed the checks.
            CmdB.Execute()

            ' Each condition ends with the connector tag plus one space. The last five characters
            ' of "A>0  AND  " are "AND  ", so dropping them leaves "A>0  ". An OR tag likewise
            ' ends in " OR  ".
            If JW <> "" Then
                If Microsoft.VisualBasic.Right(JW, 3) = "OR " Then
                    JW = Microsoft.VisualBasic.Left(JW, JW.Length - 3)
                Else
                    JW = Microsoft.VisualBasic.Left(JW, JW.Length - 5)
                End If
            End If

            ' With no filled row, JW is empty and the statement ends in " WHERE ". W.Tag is then
            ' left unset below, so this text is not returned.
            SQL = SQL & JF & " WHERE " & JW

            If JW <> "" Then
                Dim DR As DataRow = LS.NewRow
                DR("TN") = "MAINTABLE"
                ' The MAINTABLE row carries the full SELECT of main-table IDs. The caller receives
                ' all of LS through W.Tag.
                DR("TJ") = SQL
                LS.Rows.Add(DR)


                W.Tag = LS
            End If
        ElseIf RTY = 1 Then 'For普通表的处理
            ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Transaction

            Dim TI As New TransactionItem
            TI.CommandText = "DELETE FROM SYS_USER_QUERY WHERE RID='" & SqlText(RID) & "' AND UUID='" & SqlText(UUID) & "'"
            CmdB.Transaction.Add(TI)

            For i = 1 To ADS.Children.Count
                Dim SP As StackPanel = ADS.Children(i - 1)
                Dim C1A As C1.WPF.C1ComboBox = SP.Children(0)
                Dim C1B As C1.WPF.C1ComboBox = SP.Children(1)
                Dim C1C As C1.WPF.C1ComboBox = SP.Children(3)
                Dim TB1 As C1.WPF.C1TextBoxBase = SP.Children(2)
                If C1A.SelectedIndex > -1 Then
                    ' For RTY 1 the column name is used directly, with no table prefix and no
                    ' join.
                    Dim F0 As String = C1A.SelectedItem.Content
                    TI = New TransactionItem
                    TI.CommandText = "INSERT SYS_USER_QUERY(UUID,RID,FIELD,OP,VALUE,LO,SEQ) VALUES('" + SqlText(UUID) + "','" + SqlText(RID) + "','" + SqlText(C1A.SelectedItem.Content) + "','" + SqlText(C1B.SelectedItem.Content) + "','" + TB1.Text.Replace("'", "''") + "','" + SqlText(C1C.SelectedItem.Content) + "'," + i.ToString + ")"
                    CmdB.Transaction.Add(TI)
                    ' Only numeric columns (TabIndex 1) take unquoted values. Every other column
                    ' has TabIndex 3 and is quoted.
                    If C1A.SelectedItem.TabIndex = 1 Then
                        If C1B.SelectedItem.Tag = "LIKE" Or C1B.SelectedItem.Tag = "NOT LIKE" Then
                            C1.WPF.C1MessageBox.Show(C1A.SelectedItem.Content + Environment.NewLine + CStr(Application.Current.Resources("C_Search006")), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                            Exit Sub
                        End If

                        If TB1.Text = "" Then
                            SQL = SQL + F0 + C1B.SelectedItem.Tag + "0 " + C1C.SelectedItem.Tag + " "
                        Else
                            If Not IsNumeric(TB1.Text) Then
                                C1.WPF.C1MessageBox.Show(C1A.SelectedItem.Content + Environment.NewLine + CStr(Application.Current.Resources("C_Search001")), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                                Exit Sub
                            End If

                            SQL = SQL + F0 + C1B.SelectedItem.Tag + TB1.Text + " " + C1C.SelectedItem.Tag + " "
                        End If
                    Else
                        If C1B.SelectedItem.Tag <> "LIKE" And C1B.SelectedItem.Tag <> "NOT LIKE" Then
                            SQL = SQL + F0 + C1B.SelectedItem.Tag + "'" + TB1.Text.Replace("'", "''") + "' " + C1C.SelectedItem.Tag + " "
                        Else
                            SQL = SQL + F0 + " " + C1B.SelectedItem.Tag + "'%" + TB1.Text.Replace("'", "''") + "%' " + C1C.SelectedItem.Tag + " "
                        End If
                    End If
                End If
            Next

            CmdB.Execute()

            If SQL <> "" Then
                If Microsoft.VisualBasic.Right(SQL, 3) = "OR " Then
                    SQL = Microsoft.VisualBasic.Left(SQL, SQL.Length - 3)
                Else
                    SQL = Microsoft.VisualBasic.Left(SQL, SQL.Length - 5)
                End If
                ' W.Tag gets the bare condition list with no SELECT or WHERE. For example, "A>0
                ' AND  B='x'  AND  " becomes "A>0  AND  B='x'  ".
                W.Tag = SQL
            End If
        ElseIf RTY = 2 Then '对报表的处理，处理条件语句
            ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Transaction

            Dim TI As New TransactionItem
            TI.CommandText = "DELETE FROM SYS_USER_QUERY WHERE RID='" & SqlText(RID) & "' AND UUID='" & SqlText(UUID) & "'"
            CmdB.Transaction.Add(TI)
            For i = 1 To ADS.Children.Count
                Dim SP As StackPanel = ADS.Children(i - 1)
                Dim C1A As C1.WPF.C1ComboBox = SP.Children(0)
                Dim C1B As C1.WPF.C1ComboBox = SP.Children(1)
                Dim C1C As C1.WPF.C1ComboBox = SP.Children(3)
                Dim TB1 As C1.WPF.C1TextBoxBase = SP.Children(2)
                If C1A.SelectedIndex > -1 Then
                    ' AddField sets no TabIndex on RTY 2 items, so it never equals 1 and every
                    ' value is quoted or used with LIKE.
                    Dim F0 As String = C1A.SelectedItem.Content
                    TI = New TransactionItem
                    TI.CommandText = "INSERT SYS_USER_QUERY(UUID,RID,FIELD,OP,VALUE,LO,SEQ) VALUES('" + SqlText(UUID) + "','" + SqlText(RID) + "','" + SqlText(C1A.SelectedItem.Content) + "','" + SqlText(C1B.SelectedItem.Content) + "','" + TB1.Text.Replace("'", "''") + "','" + SqlText(C1C.SelectedItem.Content) + "'," + i.ToString + ")"
                    CmdB.Transaction.Add(TI)
                    If C1A.SelectedItem.TabIndex = 1 Then
                        If C1B.SelectedItem.Tag = "LIKE" Or C1B.SelectedItem.Tag = "NOT LIKE" Then
                            C1.WPF.C1MessageBox.Show(C1A.SelectedItem.Content + Environment.NewLine + CStr(Application.Current.Resources("C_Search006")), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                            Exit Sub
                        End If

                        If TB1.Text = "" Then
                            SQL = SQL + F0 + C1B.SelectedItem.Tag + "0 " + C1C.SelectedItem.Tag + " "
                        Else
                            If Not IsNumeric(TB1.Text) Then
                                C1.WPF.C1MessageBox.Show(C1A.SelectedItem.Content + Environment.NewLine + CStr(Application.Current.Resources("C_Search001")), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                                Exit Sub
                            End If

                            SQL = SQL + F0 + C1B.SelectedItem.Tag + TB1.Text + " " + C1C.SelectedItem.Tag + " "
                        End If
                    Else
                        If C1B.SelectedItem.Tag <> "LIKE" And C1B.SelectedItem.Tag <> "NOT LIKE" Then
                            SQL = SQL + F0 + C1B.SelectedItem.Tag + "'" + TB1.Text.Replace("'", "''") + "' " + C1C.SelectedItem.Tag + " "
                        Else
                            SQL = SQL + F0 + " " + C1B.SelectedItem.Tag + "'%" + TB1.Text.Replace("'", "''") + "%' " + C1C.SelectedItem.Tag + " "
                        End If
                    End If
                End If
            Next

            Dim LC As Integer

            ' Parentheses are counted as the length lost when they are removed. Connectors "AND ("
            ' on one row and ") AND" on a later row give LC = RC = 1. Parentheses typed into
            ' values count too.
            LC = Len(SQL) - Len(Replace(SQL, "(", ""))
            Dim RC As Integer
            RC = Len(SQL) - Len(Replace(SQL, ")", ""))

            If LC <> RC Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("P_Report131"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' Only reached when the counts match, so unbalanced input neither saves nor closes the
            ' window.
            CmdB.Execute()

            If SQL <> "" Then
                If Microsoft.VisualBasic.Right(SQL, 3) = "OR " Then
                    SQL = Microsoft.VisualBasic.Left(SQL, SQL.Length - 3)
                Else
                    SQL = Microsoft.VisualBasic.Left(SQL, SQL.Length - 5)
                End If
                W.Tag = SQL
            End If
        End If

        ' Closes the host window on every path that gets here, whether or not a condition was
        ' built.
        W.Close()
    End Sub

    ''' <summary>
    ''' Tests the lowest bit. 7 gives True, 10 gives False, and negative odd numbers also give True
    ''' in two's complement.
    ''' </summary>
    Public Function JudgeOddEvenNumber(ByVal OddEvenNumber As Long) As Boolean
        Dim bRel As Boolean
        bRel = (OddEvenNumber And 1) <> 0
        Return bRel
    End Function

    ''' <summary>
    ''' Doubles single quotes so the text can sit inside a SQL literal: O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function SqlText(ByVal S As Object) As String
        Return Replace(CStr(S), "'", "''")
    End Function
    Private Sub B_Clear_Click(sender As Object, e As RoutedEventArgs) Handles B_Clear.Click
        ' Rebuilds eight empty rows; True skips restoring TQ. The stored conditions change only
        ' when OK saves.
        ADS.Children.Clear()
        AddField(True)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        ' W.Tag stays unset, so the caller receives no new conditions.
        RFL = Nothing
        W.Close()
    End Sub


    Private Sub AddField(ByVal C As Boolean)
        ' Always builds eight rows, so at most the first eight saved conditions can be restored.
        For i = 1 To 8
            Dim SP As New StackPanel
            Dim C1A As New C1.WPF.C1ComboBox
            Dim C1B As New C1.WPF.C1ComboBox
            Dim C1C As New C1.WPF.C1ComboBox
            Dim Im1 As New Image
            Dim TB1 As New C1.WPF.C1TextBoxBase
            '创建内容
            '第 1 个ComboBox
            SP.Orientation = Orientation.Horizontal
            C1A.VerticalAlignment = VerticalAlignment.Center
            C1A.Width = 216
            C1A.AutoComplete = False
            If RTY = 0 Then '判断列表还是报表
                For j = 1 To TT.Rows.Count
                    Dim CI As New C1.WPF.C1ComboBoxItem
                    CI.Content = TT.Rows(j - 1)("TABLEFIELDALIAS")
                    CI.Tag = TT.Rows(j - 1)("TABLEFIELDNAME") + "|" + TT.Rows(j - 1)("FIELDFORMULA")
                    ' OK treats DATATYPEID 1 and 2 as numeric.
                    CI.TabIndex = CInt(TT.Rows(j - 1)("DATATYPEID"))
                    C1A.Items.Add(CI)
                Next
            ElseIf RTY = 1 Then
                Dim DT As DataTable = RFL.OwnerTable
                For j = 1 To DT.Columns.Count
                    Dim CI As New C1.WPF.C1ComboBoxItem
                    CI.Content = DT.Columns(j - 1).ColumnName
                    ' Numeric column types get TabIndex 1 (unquoted values). All other types get 3
                    ' (quoted).
                    If C1.WPF.TypeEx.IsNumeric(DT.Columns(j - 1).DataType) Then
                        CI.TabIndex = 1
                    Else
                        CI.TabIndex = 3
                    End If
                    C1A.Items.Add(CI)
                Next
            ElseIf RTY = 2 Then
                ' RFO items get no Tag or TabIndex, only the column name as Content.
                If RFO.Count > 0 Then
                    For j = 1 To RFO.Count
                        Dim CI As New C1.WPF.C1ComboBoxItem
                        CI.Content = RFO(j - 1).Name
                        C1A.Items.Add(CI)
                    Next
                End If
            End If

            '第2个ComboBox=、<> 、like、not like。
            C1B.AutoComplete = False
            C1B.VerticalAlignment = VerticalAlignment.Center
            C1B.Width = 55
            ' Content is what is shown and saved; Tag is what goes into the SQL. LIKE and NOT LIKE
            ' show localized text.
            Dim CI2 As New C1.WPF.C1ComboBoxItem
            CI2.Content = "="
            CI2.Tag = "="
            C1B.Items.Add(CI2)
            Dim CI3 As New C1.WPF.C1ComboBoxItem
            CI3.Content = "<>"
            CI3.Tag = "<>"
            C1B.Items.Add(CI3)
            Dim CI4 As New C1.WPF.C1ComboBoxItem
            CI4.Content = ">"
            CI4.Tag = ">"
            C1B.Items.Add(CI4)
            Dim CI5 As New C1.WPF.C1ComboBoxItem
            CI5.Content = "<"
            CI5.Tag = "<"
            C1B.Items.Add(CI5)
            Dim CI8 As New C1.WPF.C1ComboBoxItem
            CI8.Content = ">="
            CI8.Tag = ">="
            C1B.Items.Add(CI8)
            Dim CI9 As New C1.WPF.C1ComboBoxItem
            CI9.Content = "<="
            CI9.Tag = "<="
            C1B.Items.Add(CI9)
            Dim CI6 As New C1.WPF.C1ComboBoxItem
            CI6.Content = CStr(Application.Current.Resources("C_Search002"))
            CI6.Tag = "LIKE"
            C1B.Items.Add(CI6)
            Dim CI7 As New C1.WPF.C1ComboBoxItem
            CI7.Content = CStr(Application.Current.Resources("C_Search003"))
            CI7.Tag = "NOT LIKE"
            C1B.Items.Add(CI7)
            ' "=" is preselected, so a row with a field chosen always has an operator.
            C1B.SelectedIndex = 0

            TB1.VerticalAlignment = VerticalAlignment.Center
            TB1.Width = 80

            C1C.AutoComplete = False
            C1C.Width = 60
            Dim CI11 As New C1.WPF.C1ComboBoxItem
            CI11.Content = CStr(Application.Current.Resources("C_Search004"))
            ' Connector tags are padded with spaces, and the trimming in OK relies on each
            ' condition ending in a tag plus one space. The parenthesis variants let rows be
            ' grouped.
            CI11.Tag = " AND "
            C1C.Items.Add(CI11)
            Dim CI12 As New C1.WPF.C1ComboBoxItem
            CI12.Content = CStr(Application.Current.Resources("C_Search005"))
            CI12.Tag = " OR "
            C1C.Items.Add(CI12)
            Dim CI13 As New C1.WPF.C1ComboBoxItem
            CI13.Content = CStr(Application.Current.Resources("C_Search004")) & "("
            CI13.Tag = " AND ( "
            C1C.Items.Add(CI13)
            Dim CI14 As New C1.WPF.C1ComboBoxItem
            CI14.Content = ")" & CStr(Application.Current.Resources("C_Search004"))
            CI14.Tag = " ) AND "
            C1C.Items.Add(CI14)
            Dim CI15 As New C1.WPF.C1ComboBoxItem
            CI15.Content = CStr(Application.Current.Resources("C_Search005")) & "("
            CI15.Tag = " OR ( "
            C1C.Items.Add(CI15)
            Dim CI16 As New C1.WPF.C1ComboBoxItem
            CI16.Content = ")" & CStr(Application.Current.Resources("C_Search005"))
            CI16.Tag = " ) OR "
            C1C.Items.Add(CI16)

            ' AND is preselected as the connector.
            C1C.SelectedIndex = 0

            Im1.Source = New BitmapImage(New Uri("/WelviTo;component/Theme/0501.png", UriKind.Relative))
            Im1.Margin = New Thickness(3, 0, 0, 0)
            Im1.Cursor = System.Windows.Input.Cursors.Hand
            Im1.Width = 16
            Im1.Height = 16
            ' Clearing the field selection makes OK skip this row. The connector keeps its value.
            AddHandler Im1.MouseLeftButtonDown, Sub()
                                                    C1A.SelectedIndex = -1
                                                    C1B.SelectedIndex = 0
                                                    TB1.Text = ""
                                                End Sub
            '增加进容器
            SP.Children.Add(C1A)
            SP.Children.Add(C1B)
            SP.Children.Add(TB1)
            SP.Children.Add(C1C)
            SP.Children.Add(Im1)
            'Load的时候，若重新打开之前保存的条件
            If TQ.Rows.Count >= i And C = False Then
                Dim F As String = TQ.Rows(i - 1)("FIELD")
                If RTY = 0 Then
                    If TT.Rows.Where(Function(Row) Row("TABLEFIELDALIAS") = F).Count > 0 Then
                        C1A.Text = F
                        C1B.Text = TQ.Rows(i - 1)("OP")
                        C1C.Text = TQ.Rows(i - 1)("LO")
                        TB1.Text = TQ.Rows(i - 1)("VALUE")
                    End If
                ElseIf RTY = 1 Then
                    If RFL.OwnerTable.Columns.Contains(F) Then
                        C1A.Text = F
                        C1B.Text = TQ.Rows(i - 1)("OP")
                        C1C.Text = TQ.Rows(i - 1)("LO")
                        TB1.Text = TQ.Rows(i - 1)("VALUE")
                    End If
                ElseIf RTY = 2 Then
                    If RFO.Contains(F) Then
                        C1A.Text = F
                        C1B.Text = TQ.Rows(i - 1)("OP")
                        C1C.Text = TQ.Rows(i - 1)("LO")
                        TB1.Text = TQ.Rows(i - 1)("VALUE")
                    End If
                End If
            End If

            ADS.Children.Add(SP)
        Next
    End Sub
End Class
