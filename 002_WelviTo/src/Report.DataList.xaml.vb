' Runs report queries into the page's main list grid or its detail grid, builds a typed column for
' each result field from field metadata, and saves and reapplies the user's column grouping.
' DataListView sends SQL text through the shared command CmdB, swaps the result into the shared
' DataSet Ds as T_DATA and, when SYS_VIEW_TABLEFIELD is loaded, builds columns before binding the
' rows. GetDataGroup reloads SYS_REPORT_GROUP into Ds for DataGroup to apply, and
' DataView_GroupChanged writes a new grouping back in one transaction and then calls GetDataGroup.
' GetDetails fills the detail table chooser, and ViewDetails opens or closes the detail pane,
' handing the query for the selected record to BuildingSQLView. Grid event handlers number rows,
' color locked cells and turn a double click into edit or view.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite

Partial Public Class Report
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' 数据列表显示
    ''' </summary>
    ''' <param name="S"></param>
    ''' <param name="D"></param>
    ''' <param name="H"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DataListView(ByVal S As String, ByVal D As Boolean, ByVal H As Boolean) As Boolean
        ' S is the SQL text to run. D picks the target: False fills the main grid DataView, True
        ' fills the detail grid DataDetails. H, together with VerID = 3, shows the grid's first
        ' bottom row. The result is True on success, or when no field metadata is loaded, and
        ' False after an error message has been shown.
        Dim DV As SCDataView
        ' Precondition: the first child of GridQY is an SCDataView. This lookup sits outside the
        ' Try, so a failure here is not caught by the handler below.
        DV = GridQY.Children(0)
        Try
            ' ClearCmdB resets the shared command before reuse; each method in this class that
            ' runs a command calls it before setting its own text and parameters.
            ClearCmdB()
            CmdB.CommandText = S
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            ' Only the grid that is about to be filled shows the loading state.
            If Not D Then
                DV.DataView.IsLoading = True
            Else
                DV.DataDetails.IsLoading = True
            End If
            Dim CR As DbCommandExecuteResult = CmdB.Execute()
            ' An empty ErrMsg means success. Otherwise the Else branch further down clears both
            ' loading flags, shows E3032 and returns False.
            If CR.ErrMsg = "" Then
                ' The old T_DATA is dropped first because adding a table whose name already exists
                ' in a DataSet throws.
                If Ds.Tables.IndexOf("T_DATA") <> -1 Then
                    Ds.Tables.Remove("T_DATA")
                End If
                CR.ReaderResult.TableName = "T_DATA"
                Ds.Tables.Add(CR.ReaderResult)
                ' The local references are released before the forced collection; the table itself
                ' stays reachable through Ds.
                CR.ReaderResult = Nothing
                CR = Nothing
                'GC主动回收内存
                GC.Collect()
                ' Without field metadata no columns are built, and the method returns True before
                ' ItemsSource and the row count label are set.
                If Ds.Tables.IndexOf("SYS_VIEW_TABLEFIELD") = -1 Then
                    Return True
                End If
                If Not D Then
                    ' Columns are built only once per grid. When the target grid already has
                    ' columns, column building is skipped and only the item source and row count
                    ' below are set.
                    If DV.DataView.Columns.Count > 0 Then GoTo SetSource
                Else
                    If DV.DataDetails.Columns.Count > 0 Then GoTo SetSource
                End If
                ' One grid column is built for each result column, in result order; I - 1 is the
                ' zero-based column index.
                For I = 1 To Ds.Tables("T_DATA").Columns.Count
                    Dim CN As String = Ds.Tables("T_DATA").Columns(I - 1).ColumnName
                    ' Formula, Format, DataTypeID and isB are reset explicitly on each pass. Bw,
                    ' Bh, isD and isT have no initializer, and VB keeps such loop locals from the
                    ' previous pass, so a column without a metadata row carries over the values of
                    ' the column before it.
                    Dim Bw, Bh, DataTypeID As Integer
                    Dim isD, isT As Boolean
                    Dim isB As Boolean = False
                    Dim Formula, Format As String
                    Formula = ""
                    Format = ""
                    DataTypeID = 0
                    ' The metadata row is found by matching FIELDALIAS to the result column name,
                    ' so the query's column aliases must equal those aliases. If several rows
                    ' match, the first is used; if none match, the defaults above stay.
                    Dim Row = From T In Ds.Tables("SYS_VIEW_TABLEFIELD").Rows Where T("FIELDALIAS") = CN
                    If Row.Count > 0 Then
                        ' Each read converts the field to the local's type, so a DBNull in any of
                        ' these fields raises an exception that ends in the Catch with E3031.
                        DataTypeID = Row(0)("DATATYPEID")
                        isD = Row(0)("ISDATE")
                        isT = Row(0)("ISTIME")
                        Bw = Row(0)("IMAGEW")
                        Bh = Row(0)("IMAGEH")
                        isB = Row(0)("ISBOOL")
                        Formula = Row(0)("FIELDFORMULA")
                        Format = Row(0)("FIELDFORMAT")
                    End If
                    Row = Nothing
                    ' A byte-array column becomes an image column whatever its metadata says.
                    ' Because this test comes first, binary columns never reach the DataTypeID
                    ' branches.
                    If Ds.Tables("T_DATA").Columns(I - 1).DataType.ToString() = "System.Byte[]" Then
                        Dim IC As New DataGridImageColumn
                        IC.Header = Ds.Tables("T_DATA").Columns(I - 1).ColumnName
                        IC.CanUserSort = True
                        ' The default width of 100 applies whenever IMAGEW is 0.
                        ' Otherwise IMAGEW alone sets the width.
                        If Bw = 0 Then
                            '默认宽度为100
                            IC.Width = New DataGridLength(100)
                        Else
                            IC.Width = New DataGridLength(Bw)
                        End If
                        ' Fill stretches the image to the cell in both directions without keeping
                        ' its aspect ratio.
                        IC.Stretch = Stretch.Fill
                        ' The binding path is the column name in brackets, so each DataRow is read
                        ' through its name indexer. Example: a column PHOTO binds to "[PHOTO]".
                        IC.Binding = New Binding("[" & IC.Header.ToString() & "]")
                        If Not D Then
                            DV.DataView.Columns.Add(IC)
                        Else
                            DV.DataDetails.Columns.Add(IC)
                        End If
                    ElseIf DataTypeID = 7 And Ds.Tables("T_DATA").Columns(I - 1).DataType.ToString() <> "System.Byte[]" Then
                        Dim IC As New DataGridImageColumn
                        IC.Header = Ds.Tables("T_DATA").Columns(I - 1).ColumnName
                        IC.Binding = New Binding("[" & IC.Header.ToString() & "]")
                        IC.Stretch = Stretch.Fill
                        If Not D Then
                            DV.DataView.Columns.Add(IC)
                        Else
                            DV.DataDetails.Columns.Add(IC)
                        End If
                        IC = Nothing
                    ElseIf DataTypeID = 1 Or DataTypeID = 2 Then
                        ' DataTypeID 1 or 2 gets a numeric column, and FIELDFORMAT, when it is not
                        ' empty, becomes its display format.
                        Dim NC As New DataGridNumericColumn
                        NC.Header = Ds.Tables("T_DATA").Columns(I - 1).ColumnName
                        NC.CanUserSort = True
                        NC.Binding = New Binding("[" & NC.Header.ToString() & "]")
                        ' ID, WFID, CUID and CDID are added as hidden columns. Only the other
                        ' columns receive bracketed filter and sort paths.
                        If NC.Header = "ID" Or NC.Header = "WFID" Or NC.Header = "CUID" Or NC.Header = "CDID" Then
                            NC.Visibility = Visibility.Collapsed
                        Else
                            NC.FilterMemberPath = "[" & Ds.Tables("T_DATA").Columns(I - 1).ColumnName.ToString() & "]"
                            NC.SortMemberPath = "[" & Ds.Tables("T_DATA").Columns(I - 1).ColumnName.ToString() & "]"
                        End If
                        If Not D Then
                            DV.DataView.Columns.Add(NC)
                        Else
                            DV.DataDetails.Columns.Add(NC)
                        End If
                        If Format <> "" Then
                            NC.Format = Format
                        End If
                        NC = Nothing
                    ElseIf DataTypeID = 3 And Formula = "" Then
                        Dim DT As New DataGridDateTimeColumn
                        ' ISDATE and ISTIME choose the edit mode and default format. Example: isD
                        ' True and isT False gives DateOnly with "yyyy-MM-dd"; both False falls
                        ' back to date and time. A non-empty FIELDFORMAT then replaces the default
                        ' format.
                        If isD And isT Then
                            DT.EditMode = DataGridDateTimeColumnEditMode.DateAndTime
                            DT.Format = "yyyy-MM-dd HH:mm:ss"
                        ElseIf isD And Not isT Then
                            DT.EditMode = DataGridDateTimeColumnEditMode.DateOnly
                            DT.Format = "yyyy-MM-dd"
                        ElseIf Not isD And isT Then
                            DT.EditMode = DataGridDateTimeColumnEditMode.TimeOnly
                            DT.Format = "HH:mm:ss"
                        Else
                            DT.EditMode = DataGridDateTimeColumnEditMode.DateAndTime
                            DT.Format = "yyyy-MM-dd HH:mm:ss"
                        End If
                        If Format <> "" Then
                            DT.Format = Format
                        End If
                        DT.Header = Ds.Tables("T_DATA").Columns(I - 1).ColumnName
                        DT.CanUserSort = True
                        DT.Binding = New Binding("[" & DT.Header.ToString() & "]")
                        If DT.Header = "ID" Or DT.Header = "WFID" Or DT.Header = "CUID" Or DT.Header = "CDID" Then
                            DT.Visibility = Visibility.Collapsed
                        Else
                            DT.FilterMemberPath = "[" & Ds.Tables("T_DATA").Columns(I - 1).ColumnName.ToString() & "]"
                            DT.SortMemberPath = "[" & Ds.Tables("T_DATA").Columns(I - 1).ColumnName.ToString() & "]"
                        End If
                        If Not D Then
                            DV.DataView.Columns.Add(DT)
                        Else
                            DV.DataDetails.Columns.Add(DT)
                        End If
                        DT = Nothing
                    ElseIf DataTypeID = 5 Then
                        ' CC has no declared type, so it is late-bound and the shared Header,
                        ' Binding and path assignments below work on either a text or a check box
                        ' column. DataTypeID 5 text columns wrap and are capped at 400 wide.
                        Dim CC
                        If Not isB Then
                            CC = New DataGridTextColumn
                            CC.TextWrapping = TextWrapping.Wrap
                            CC.MaxWidth = 400
                            If Format <> "" Then
                                CC.Format = Format
                            End If
                        Else
                            CC = New DataGridCheckBoxColumn
                        End If
                        CC.Header = CN
                        CC.CanUserSort = True
                        CC.Binding = New Binding("[" & CC.Header.ToString() & "]")
                        If CC.Header = "ID" Or CC.Header = "WFID" Or CC.Header = "CUID" Or CC.Header = "CDID" Then
                            CC.Visibility = Visibility.Collapsed
                            ' In the main grid only, a hidden key column copies the filter path of
                            ' the grid's first column, provided at least one column has already
                            ' been added.
                            If Not D AndAlso DV.DataView.Columns.Count > 0 Then CC.FilterMemberPath = DV.DataView.Columns(0).FilterMemberPath
                        Else
                            CC.FilterMemberPath = "[" & Ds.Tables("T_DATA").Columns(I - 1).ColumnName.ToString() & "]"
                            CC.SortMemberPath = "[" & Ds.Tables("T_DATA").Columns(I - 1).ColumnName.ToString() & "]"
                        End If
                        If Not D Then
                            DV.DataView.Columns.Add(CC)
                        Else
                            DV.DataDetails.Columns.Add(CC)
                        End If
                        CC = Nothing
                    Else
                        ' Every other case ends here: an unknown or unmatched field, or DataTypeID
                        ' 3 with a formula. It gets a plain text column without wrapping or a
                        ' width cap, or a check box column when ISBOOL is set.
                        Dim CC
                        If Not isB Then
                            CC = New DataGridTextColumn
                            If Format <> "" Then
                                CC.Format = Format
                            End If
                        Else
                            CC = New DataGridCheckBoxColumn
                        End If
                        CC.Header = CN
                        CC.CanUserSort = True
                        CC.Binding = New Binding("[" & CC.Header.ToString() & "]")
                        If CC.Header = "ID" Or CC.Header = "WFID" Or CC.Header = "CUID" Or CC.Header = "CDID" Then
                            CC.Visibility = Visibility.Collapsed
                            If Not D AndAlso DV.DataView.Columns.Count > 0 Then CC.FilterMemberPath = DV.DataView.Columns(0).FilterMemberPath
                        Else
                            CC.FilterMemberPath = "[" & Ds.Tables("T_DATA").Columns(I - 1).ColumnName.ToString() & "]"
                            CC.SortMemberPath = "[" & Ds.Tables("T_DATA").Columns(I - 1).ColumnName.ToString() & "]"
                        End If
                        If Not D Then
                            DV.DataView.Columns.Add(CC)
                        Else
                            DV.DataDetails.Columns.Add(CC)
                        End If
                        CC = Nothing
                    End If
                Next
' Reached after the columns are built, or directly through GoTo when the grid already had columns.
' Everything from here runs on each successful load that has metadata.
SetSource:
                If Not D Then
                    ' FCC columns are frozen only when the grid has more columns than FCC.
                    ' Example: FCC 2 with 5 columns freezes the first 2. FCC 5 with 5 columns
                    ' leaves FrozenColumnCount unchanged.
                    If DV.DataView.Columns.Count > FCC Then DV.DataView.FrozenColumnCount = FCC
                    DV.DataView.CanUserFilter = True
                    ' Reloading the main list clears the detail grid's rows, which belonged to the
                    ' previously selected record.
                    DV.DataDetails.ItemsSource = Nothing
                Else
                    If DV.DataDetails.Columns.Count > FCC Then DV.DataDetails.FrozenColumnCount = FCC
                    DV.DataDetails.CanUserFilter = True
                End If
                If Not D Then
                    ' The grid is bound straight to the DataRow collection, which the bracketed
                    ' bindings above index by column name.
                    DV.DataView.ItemsSource = Ds.Tables("T_DATA").Rows
                    ' The label text is a prefix from the resource P_Report055, then the row
                    ' count, then a suffix from the resource P_Report030.
                    DV.T_Count.Text = Application.Current.Resources("P_Report055") & Ds.Tables("T_DATA").Rows.Count.ToString() & Application.Current.Resources("P_Report030")
                    ' The first bottom row is shown only when VerID is 3 and H is True; in every
                    ' other case it is collapsed.
                    If (VerID = 3 And H) Then
                        DV.DataView.BottomRows(0).Visibility = Visibility.Visible
                    Else
                        DV.DataView.BottomRows(0).Visibility = Visibility.Collapsed
                    End If
                    ' With 4 or fewer columns, the main grid shows column headers only and hides
                    ' row headers. The detail grid does this only at 1 or fewer columns.
                    If DV.DataView.Columns.Count <= 4 Then
                        DV.DataView.HeadersVisibility = DataGridHeadersVisibility.Column
                    End If
                Else
                    DV.DataDetails.ItemsSource = Ds.Tables("T_DATA").Rows
                    If (VerID = 3 And H) Then
                        DV.DataDetails.BottomRows(0).Visibility = Visibility.Visible
                    Else
                        DV.DataDetails.BottomRows(0).Visibility = Visibility.Collapsed
                    End If
                    If DV.DataDetails.Columns.Count <= 1 Then
                        DV.DataDetails.HeadersVisibility = DataGridHeadersVisibility.Column
                    End If
                End If
            Else
                ' On a query error, both grids leave the loading state and ILC is set before False
                ' is returned, as in the Catch below.
                DV.DataView.IsLoading = False
                DV.DataDetails.IsLoading = False
                C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3032", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                ILC = True
                Return False
            End If
            ' Both flags are cleared even though only one was raised, so this path does not need
            ' to check D.
            DV.DataView.IsLoading = False
            DV.DataDetails.IsLoading = False
            'GC主动回收内存
            GC.Collect()
        Catch ex As Exception
            ' Any exception in the Try, such as a failed metadata conversion or a late-bound
            ' property call, ends here with E3031.
            DV.DataView.IsLoading = False
            DV.DataDetails.IsLoading = False
            ILC = True
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E3031", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' 获取视图分组
    ''' </summary>
    ''' <param name="RID"></param>
    ''' <remarks></remarks>
    Private Sub DataGroup(ByVal RID As String)
        ' Applies the stored grouping for RID to the main grid. Only Ds is read here, so
        ' GetDataGroup must already have loaded SYS_REPORT_GROUP.
        Dim DV As SCDataView
        DV = GridQY.Children(0)
        ' The rows are taken in table order, which becomes the grouping order: the first stored
        ' column is the outer group.
        Dim Row = From T In Ds.Tables("SYS_REPORT_GROUP").Rows Where T("RID") = RID
        If Row.Count > 0 Then
            ' GroupChanged is detached while the grouping is applied, so GroupBy does not make
            ' DataView_GroupChanged write the same grouping straight back; it is attached again
            ' afterwards.
            RemoveHandler DV.DataView.GroupChanged, AddressOf DataView_GroupChanged
            ' GP has one slot for each stored row. A COLNAME that matches no column Name leaves
            ' its slot Nothing.
            Dim GP(Row.Count - 1) As DataGridColumn
            Dim gcc As String
            For I = 1 To Row.Count
                gcc = Row(I - 1)("COLNAME")
                For J = 1 To DV.DataView.Columns.Count
                    ' Every column is checked against each stored name; if two columns shared a
                    ' Name, the later one would fill the slot.
                    Dim Col As String = DV.DataView.Columns(J - 1).Name
                    If gcc = Col Then
                        GP(I - 1) = DV.DataView.Columns(J - 1)
                    End If
                Next
            Next
            DV.DataView.GroupBy(GP)
            DV.DataView.CanUserGroup = True
            AddHandler DV.DataView.GroupChanged, AddressOf DataView_GroupChanged
        End If
    End Sub

    ''' <summary>
    ''' 获取数据分组
    ''' </summary>
    ''' <param name="RID"></param>
    ''' <remarks></remarks>
    Private Sub GetDataGroup(ByVal RID As String)
        ' Loads the stored grouping rows for the current UUID and RID. Single quotes are doubled
        ' so each value stays inside its SQL string literal; for example, A'B is sent as 'A''B'.
        ClearCmdB()
        SQL = "SELECT * FROM SYS_REPORT_GROUP WHERE UUID='" & Replace(UUID, "'", "''") & "' AND RID='" & Replace(RID, "'", "''") & "'"
        CmdB.CommandText = SQL
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CR As DbCommandExecuteResult = CmdB.Execute()
        If CR.ErrMsg = "" Then
            If Ds.Tables.IndexOf("SYS_REPORT_GROUP") <> -1 Then
                Ds.Tables.Remove("SYS_REPORT_GROUP")
            End If
            CR.ReaderResult.TableName = "SYS_REPORT_GROUP"
            Ds.Tables.Add(CR.ReaderResult)
        Else
            ' On error, the copy of SYS_REPORT_GROUP already in Ds is left as it was, and only
            ' E3063 is shown.
            C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3063", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
        CR.ReaderResult = Nothing
        'GC主动回收内存
        GC.Collect()
    End Sub

    ''' <summary>
    ''' 保存视图分组
    ''' The grouping given to the list is kept per user and template (SYS_REPORT_GROUP, one row per
    ''' grouped column, in order); DataGroup applies it again.
    ''' </summary>
    Private Sub DataView_GroupChanged(sender As Object, e As DataGridGroupChangedEventArgs)
        ' The grouping is stored against the ID of the tree group currently selected in the tree
        ' control inside GridGT.
        Dim RID As String = GetTreeID(CType(GridGT.Children(0), SCTreeView).TreeGroup)
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        ' The delete and the inserts are queued as TransactionItems on one command, so the old
        ' grouping is removed and the new one written by a single Execute call.
        CmdB.ExecuteType = DbExecuteType.Transaction
        Dim TI As New TransactionItem
        ' Deleting first makes the stored rows match the new grouping exactly. When
        ' e.GroupedColumns is empty, only the delete is queued, which clears the saved grouping.
        TI.CommandText = "DELETE FROM SYS_REPORT_GROUP WHERE UUID=@UUID AND RID=@RID"
        TI.Parameters.AddWithValue("@UUID", UUID)
        TI.Parameters.AddWithValue("@RID", RID)
        CmdB.Transaction.Add(TI)
        ' One row is inserted for each grouped column, in the order e.GroupedColumns gives them.
        For Each Col As DataGridColumn In e.GroupedColumns
            TI = New TransactionItem
            ' DataGroup matches COLNAME against the column Name, so the Name is what is stored.
            TI.CommandText = "INSERT INTO SYS_REPORT_GROUP(UUID,RID,COLNAME) VALUES(@UUID,@RID,@COLNAME)"
            TI.Parameters.AddWithValue("@UUID", UUID)
            TI.Parameters.AddWithValue("@RID", RID)
            TI.Parameters.AddWithValue("@COLNAME", Col.Name)
            CmdB.Transaction.Add(TI)
        Next
        Dim CR As DbCommandExecuteResult = CmdB.Execute()
        If CR.ErrMsg = "" Then
            ' After a successful save, the copy in Ds is refreshed so that a later DataGroup call
            ' applies what was saved.
            GetDataGroup(RID)
        Else
            C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3012", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' 当前记录
    ''' The "More" menu's actions read the selected record's ID from the menu list's DataContext
    ''' (ReportExtend), and an open detail pane follows the selected record.
    ''' </summary>
    Private Sub DataView_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs)
        ' Nothing and String selections are ignored. Any other item must expose an ID field
        ' through its default indexer.
        Dim DV As SCDataView = GridQY.Children(0)
        Dim Item As Object = DV.DataView.SelectedItem
        If Item Is Nothing OrElse TypeOf Item Is String Then Exit Sub
        ' The ID is stored as text, and only when the More button's content is a C1MenuList.
        If TypeOf DV.B_EXTEND.Content Is C1MenuList Then CType(DV.B_EXTEND.Content, C1MenuList).DataContext = Item("ID").ToString
        ' While the detail checkbox is checked, the pane reloads for the new record.
        If DV.IsDetails.IsChecked = True Then ViewDetails(True)
    End Sub

    '行号，从1开始
    Private Sub DataView_LoadedRowHeaderPresenter(sender As Object, e As DataGridRowEventArgs)
        ' e.Row.Index is zero-based, so the first row is labelled 1. A new TextBlock is set each
        ' time a header presenter loads, so the label follows the row's index at that moment.
        Dim TB As New TextBlock
        TB.Text = (e.Row.Index + 1).ToString()
        TB.VerticalAlignment = VerticalAlignment.Center
        TB.HorizontalAlignment = HorizontalAlignment.Center
        e.Row.HeaderPresenter.Content = TB
    End Sub

    Private Sub DataDetails_LoadedRowHeaderPresenter(sender As Object, e As DataGridRowEventArgs)
        ' The detail grid numbers its rows through the same handler.
        DataView_LoadedRowHeaderPresenter(sender, e)
    End Sub

    Private Sub DataView_LoadedColumnHeaderPresenter(sender As Object, e As DataGridColumnEventArgs)
        e.Column.HeaderPresenter.HorizontalContentAlignment = HorizontalAlignment.Center
    End Sub

    ''' <summary>
    ''' A locked record's lock cell shows in red: "锁定" in the 锁 column, "True" in the LOCK column
    ''' (the values ManualLock writes).
    ''' </summary>
    Private Sub DataView_LoadedCellPresenter(sender As Object, e As DataGridCellEventArgs)
        ' Appending an empty string turns a Nothing value into "", so the comparisons below always
        ' get a string.
        Dim V As String = e.Cell.Value & ""
        ' Both tests compare the column Name with its square brackets included.
        If (e.Cell.Column.Name = "[锁]" And V = "锁定") Or (e.Cell.Column.Name = "[LOCK]" And V = "True") Then
            e.Cell.Presenter.Foreground = Brushes.Red
        End If
    End Sub

    '双击记录：有修改权限时修改，否则查看
    Private Sub DataView_LoadedRowPresenter(sender As Object, e As DataGridRowEventArgs)
        ' Row presenters are reused as the grid scrolls, so the handler is removed before it is added.
        RemoveHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf DataRow_MouseLeftButtonDown
        AddHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf DataRow_MouseLeftButtonDown
    End Sub

    Private Sub DataRow_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' ClickCount 2 marks a double click; single clicks are left to the grid.
        If e.ClickCount = 2 Then
            Dim DV As SCDataView = GridQY.Children(0)
            ' The enabled state of B_Edit decides the action. Both paths call the same handlers as
            ' the toolbar buttons, with those buttons as sender.
            If DV.B_Edit.IsEnabled Then B_Edit_Click(DV.B_Edit, New RoutedEventArgs) Else B_View_Click(DV.B_View, New RoutedEventArgs)
        End If
    End Sub

    Private Sub DataView_FilterOpened(sender As Object, e As DataGridColumnValueEventArgs(Of IDataGridFilter))
        ' Each time a filter opens, the grid is set to combine column filters with And, so a row
        ' must match every active filter.
        CType(sender, C1DataGrid).FiltersCombination = DataGridFilterCombination.And
    End Sub

    ''' <summary>
    ''' 获取明细表
    ''' The template's detail tables (SYS_TABLE type 2) fill DetailsList, and the detail pane is
    ''' offered when there is one. This ends the template's load, so the tree is unlocked.
    ''' </summary>
    Private Function GetDetails(ByVal RID As String) As Boolean
        Dim DV As SCDataView = GridQY.Children(0)
        ' ILC is set before the query, so it is already True on both the error return and the
        ' success return.
        ILC = True
        ClearCmdB()
        ' Detail tables come in SEQ order. TABLEALIAS is shown, and TID is kept in the item's Tag,
        ' which ViewDetails passes to BuildingSQLView.
        CmdB.CommandText = "SELECT TID,TABLEALIAS FROM SYS_TABLE WHERE RID=@RID AND TABLETYPE=2 ORDER BY SEQ"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim CR As DbCommandExecuteResult = CmdB.Execute()
        If CR.ErrMsg <> "" Then
            C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3011", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return False
        End If
        ' The list is cleared before it is refilled, so a switch of template does not keep the
        ' previous template's tables.
        DV.DetailsList.Items.Clear()
        For Each R As DataRow In CR.ReaderResult.Rows
            Dim CI As New C1ComboBoxItem
            CI.Content = R("TABLEALIAS").ToString
            CI.Tag = R("TID").ToString
            DV.DetailsList.Items.Add(CI)
        Next
        If DV.DetailsList.Items.Count > 0 Then
            DV.DetailsList.SelectedIndex = 0
            DV.IsDetails.Visibility = Visibility.Visible
            DV.IsDetails.IsEnabled = True
            ' Picking another detail table reloads the pane, using the checkbox state at the
            ' moment of the change.
            AddHandler DV.DetailsList.SelectedItemChanged, Sub(s1, e1) ViewDetails(DV.IsDetails.IsChecked = True)
        End If
        ' When DetailsList has no selected item, this call closes the pane instead of opening it.
        ViewDetails(DV.IsDetails.IsChecked = True)
        Return True
    End Function

    ''' <summary>
    ''' 明细窗格
    ''' V opens the pane under the list (at the user's saved height, TREEHEIGHT) with the selected
    ''' record's rows of the detail table picked in DetailsList; False closes it.
    ''' </summary>
    Private Sub ViewDetails(ByVal V As Boolean)
        Dim DV As SCDataView = GridQY.Children(0)
        ' The pane opens only when a detail table is chosen; otherwise V is forced to False.
        V = V AndAlso DV.DetailsList.SelectedItem IsNot Nothing
        ' Open height is UserHeight when positive, otherwise 200, and closing sets it to 0.
        ' Example: a UserHeight of 0 opens at 200, and a UserHeight of 320 opens at 320.
        DV.SP7.Height = New GridLength(If(V, If(UserHeight > 0, UserHeight, 200), 0))
        DV.SP6.Visibility = If(V, Visibility.Visible, Visibility.Collapsed)
        ' The detail grid and the table chooser follow the visibility of SP6.
        DV.DataDetails.Visibility = DV.SP6.Visibility
        DV.DetailsList.Visibility = DV.SP6.Visibility
        If Not V Then Exit Sub
        Dim Item As Object = DV.DataView.SelectedItem
        ' Without a usable selection, the detail grid is emptied instead of queried.
        If Item Is Nothing OrElse TypeOf Item Is String Then
            DV.DataDetails.ItemsSource = Nothing
        Else
            ' BuildingSQLView receives the template ID from the tree, the chosen detail table's
            ' TID and the selected record's ID.
            BuildingSQLView(GetTreeID(CType(GridGT.Children(0), SCTreeView).TreeGroup), DV.DetailsList.SelectedItem.Tag, Item("ID").ToString)
        End If
    End Sub
End Class
