Imports C1.WPF
Imports C1.WPF.DataGrid
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Windows.Controls
Imports System.Data.Wpf.Sqlite
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class ReportList
    Inherits UserControl
    ''' <summary>
    ''' Key that selects the formula definition, its field list and its tree settings in every query
    ''' of GetDefaultReturn; single quotes are doubled before it is spliced into the SQL text.
    ''' </summary>
    Public FID As String
    ''' <summary>
    ''' Spreadsheet view whose workbook supplies the query parameters and receives the chosen
    ''' values; every access in this class is wrapped in GetLock/ReleaseLock, because
    ''' SpreadsheetGear requires the workbook set lock for work outside its own UI thread calls.
    ''' </summary>
    Public EW As WorkbookView
    ''' <summary>
    ''' Host window of this list: centred once settings are read, its header shows the running sum
    ''' in SelectionChanged, and it is closed by Cancel, Add and at the end of EnterList.
    ''' </summary>
    Public W As C1Window
    ''' <summary>
    ''' Field catalogue read by ReplaceWhere, one row per report field with TABLENAME, FIELDNAME,
    ''' DATATYPE and TABLETYPE; TABLETYPE 1 is handled as a single-cell field and any other value as
    ''' a column of detail rows.
    ''' </summary>
    Public DT As DataTable
    ''' <summary>
    ''' EnterList appends a row with FILEID, FIELDNAME and IMGDATA here for every picture it places
    ''' on the sheet, so the shape name stored in the cell can be matched to its bytes.
    ''' </summary>
    Public DI As DataTable
    ''' <summary>
    ''' The first column of each row is a word to look for; when VerID is 2, a list query whose
    ''' upper-cased text contains any of these words is refused before it runs.
    ''' </summary>
    Public DJ As DataTable
    ''' <summary>
    ''' Names of fill fields whose cell value identifies a picture: before such a cell is
    ''' overwritten the shape named by its old value is deleted, and FileImg is called with the new
    ''' value.
    ''' </summary>
    Public ImgList As Collection
    ''' <summary>
    ''' Passed to UnMerge around the row insertion in EnterList so merged areas can be split before
    ''' rows are inserted and copied, then restored.
    ''' </summary>
    Public MaList As Collection
    ''' <summary>
    ''' Passed to UnMergeField, SpecialCells and MergeField while detail rows are filled, splitting
    ''' merged fields before writing and merging them again afterwards.
    ''' </summary>
    Public Mblist As Collection
    ''' <summary>
    ''' Owner of the sheet change handler; EnterList detaches RP.ExcelView_RangeChanged while it
    ''' inserts rows or re-merges fields, so those edits do not reach that handler, and attaches it
    ''' again afterwards.
    ''' </summary>
    Public RP As ReportView
    ''' <summary>
    ''' When set, ProtectExcel is called with 0 before each write to the sheet and with True or 1
    ''' after it, so protection is lifted only around the writes.
    ''' </summary>
    Public IsProtect As Boolean
    ''' <summary>
    ''' Chooses how ReplaceWhere expands a detail column: False gives a comma list of all its
    ''' values, True substitutes the list only inside IN(...) and NOT IN(...) and the value of the
    ''' selected row everywhere else.
    ''' </summary>
    Public IWD As Boolean
    Public IsWF As Boolean
    Public AUID As String
    ''' <summary>
    ''' Name of the check-box column, taken from resource C_List004 on load; the list query adds it
    ''' as a constant 0 column, and EnterList, the edit handlers and CheckAll read and write it on
    ''' each row of DD.
    ''' </summary>
    Public XZ As String
    Public WFEF As String
    ''' <summary>
    ''' Whole-sheet range of the active worksheet captured on load; named ranges such as FT and each
    ''' field name are looked up through it as Range(name).
    ''' </summary>
    Private Range As IRange
    ''' <summary>
    ''' Zero-based sheet row where filling starts: the selected row on load, moved to the first row
    ''' of FT by GetListData when the selection lies outside FT.
    ''' </summary>
    Private SR As Integer
    ''' <summary>
    ''' Text of the top-left selected cell, shown in T_Input so it can be edited and written back
    ''' when no row is checked.
    ''' </summary>
    Private SV As String
    Private CF As Boolean
    ''' <summary>
    ''' Offset from a DD column's 1-based position to its DF row: the list query puts XZ and
    ''' ROWINDEX before the fields, so the first field is DD column I = 3 and its metadata is DF row
    ''' I - 3 = 0.
    ''' </summary>
    Private CC As Integer = 3
    ''' <summary>
    ''' First result set of GetDefaultReturn, one row per list field ordered by ID, holding
    ''' SOURCEALIAS, HIDEFIELD, FIELDFORMAT, ISBOOL, ISIMAGE, DEFAULTRETURN, SOURCE and FILLFIELD;
    ''' rows must follow the order of the query's columns for the CC offset to pair them.
    ''' </summary>
    Private DF As DataTable
    ''' <summary>
    ''' Second result set of GetDefaultReturn; only its first row is read, for the formula text,
    ''' fill table and flags.
    ''' </summary>
    Private DN As DataTable
    ''' <summary>
    ''' Rows returned by the list query; the grid shows them, the XZ column keeps each row's check
    ''' state, and EnterList reads the chosen values from them by SOURCEALIAS.
    ''' </summary>
    Private DD As DataTable
    ''' <summary>
    ''' Distinct values for the first tree level; column 0 holds the VTS1 value.
    ''' </summary>
    Private DT1 As DataTable
    ''' <summary>
    ''' Distinct value pairs for the second tree level; column 0 is matched against a first-level
    ''' header and column 1 becomes the child header.
    ''' </summary>
    Private DT2 As DataTable
    ''' <summary>
    ''' Name of the detail range that is filled row by row; also used to clamp SR and to compute how
    ''' many rows are left.
    ''' </summary>
    Private FT As String
    ''' <summary>
    ''' Fill target currently being written, kept as a field so the error handler in EnterList can
    ''' name it when the range reference is invalid.
    ''' </summary>
    Private F As String
    ''' <summary>
    ''' ISFILLDETAIL: True makes EnterList write each chosen row into successive rows of FT, False
    ''' writes into single cells and keeps only the first checked row.
    ''' </summary>
    Private IFD As Boolean
    ''' <summary>
    ''' ISMS: True joins the values of all checked rows with commas into one cell instead of one row
    ''' per selection.
    ''' </summary>
    Private IMS As Boolean
    ''' <summary>
    ''' ISSINGLE: True keeps at most one row checked in the edit handlers and disables CheckAll,
    ''' even when IFD or IMS is set.
    ''' </summary>
    Private ISG As Boolean
    ''' <summary>
    ''' Upper-cased SAFIELD names of the first and second tree levels; VIEWTYPE_ItemClick filters DD
    ''' on these columns.
    ''' </summary>
    Private VT1 As String
    Private VT2 As String
    ''' <summary>
    ''' SOFIELD expressions placed in the SELECT list of the tree queries, for level one and level
    ''' two.
    ''' </summary>
    Private VTS1 As String
    Private VTS2 As String
    ''' <summary>
    ''' OBFIELD order expressions with a trailing space; left empty when OBFIELD is empty, which
    ''' makes the tree queries use DISTINCT instead of GROUP BY with MIN.
    ''' </summary>
    Private OT1 As String
    Private OT2 As String
    ''' <summary>
    ''' Sort direction from AD with a trailing space, appended directly after MIN(OT1) or MIN(OT2)
    ''' in ORDER BY.
    ''' </summary>
    Private AD1 As String
    Private AD2 As String
    ''' <summary>
    ''' Indexes of the chosen DD rows, in the order they were found; the Collection is 1-based, so
    ''' CS(1) is the first choice, and its keys are "S" plus the row index. EnterList fills it only
    ''' when empty; LoadListData clears it.
    ''' </summary>
    Private CS As New Collection
    Public Sub New()
        '执行语言的初始化组件需要此调用
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters: the selection is captured first, GetDefaultReturn fills DF, DN and the tree
    ''' settings, and only then GetListData, which reads all of these, builds the query and the
    ''' grid.
    ''' </summary>
    Private Sub ReportList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        XZ = Application.Current.Resources("C_List004")
        ' Detached on first run so a later Loaded event does not rebuild the list; reuse of the
        ' control goes through LoadListData and Refresh instead.
        RemoveHandler Me.Loaded, AddressOf ReportList_Loaded
        EW.GetLock()
        Range = EW.ActiveWorksheet.Range
        SV = EW.RangeSelection.Cells(0, 0).Text
        SR = EW.RangeSelection.Row
        EW.ReleaseLock()
        PBLoad.IsIndeterminate = True
        GetDefaultReturn()
        GetListData()
        NewRoot.Visibility = Visibility.Visible
        T_Find.Focus()
    End Sub
    ''' <summary>
    ''' Reads the settings row of DN, fills report values into the stored SQL, refuses statements
    ''' containing listed words, runs the query into DD, builds one grid column per field from its
    ''' data type and DF metadata, and for VerID 3 builds the two-level tree. Nothing happens when
    ''' DN has no rows; any exception releases the lock and shows its message.
    ''' </summary>
    Private Sub GetListData()
        If DN.Rows.Count > 0 Then
            Try
                Dim FMN As String = DN.Rows(0).Item("FORMULANAME")
                Dim FMC As String = DN.Rows(0).Item("FORMULACONTENT")
                Dim FMW As String = DN.Rows(0).Item("FORMULAWHERE")
                FT = DN.Rows(0).Item("FILLTABLE")
                CF = DN.Rows(0).Item("ISCLEARFILL")
                IFD = DN.Rows(0).Item("ISFILLDETAIL")
                IMS = DN.Rows(0).Item("ISMS")
                ' ISTOP: when above 0 it becomes TOP n in the tree queries; the list query itself
                ' is not limited by it.
                Dim IsTP As Integer = DN.Rows(0).Item("ISTOP")
                Dim LI As String = DN.Rows(0).Item("LISTWC")
                ISG = DN.Rows(0).Item("ISSINGLE")
                If FMN <> "" Then
                    Add.Tag = FMN & "添加"
                End If
                EW.GetLock()
                ' Only when the workbook defines the name FT. Example: FT at Row 10 with RowCount
                ' 5 covers rows 10 to 14, so a selection at row 20 sets SR to 10 while a selection
                ' at row 12 keeps SR at 12.
                If Not EW.ActiveWorkbook.Names(FT) Is Nothing Then
                    If SR < Range(FT).Row Or SR >= Range(FT).Row + Range(FT).RowCount Then
                        ' 如果光标不在明细区域返回第一行作为填充行
                        SR = Range(FT).Row
                    End If
                End If
                EW.ReleaseLock()
                ' LISTWC is split on "|": parts 2 to 5 are Boolean texts that hide Cancel,
                ' CheckAll, T_Input and the C1BW/C1BS pair when False, and an optional part 6
                ' hides OK when True; at least six parts are read.
                If VerID = 3 And LI <> "" Then
                    Dim PA() As String = Split(LI, "|")
                    Dim PAS() As String = Split(PA(0), "*")
                    If PA(2) = False Then
                        Cancel.Visibility = Visibility.Collapsed
                    End If
                    If PA(3) = False Then
                        CheckAll.Visibility = Visibility.Collapsed
                    End If
                    If PA(4) = False Then
                        T_Input.Visibility = Visibility.Collapsed
                    End If
                    If PA(5) = False Then
                        C1BW.Visibility = Visibility.Collapsed
                        C1BS.Visibility = Visibility.Collapsed
                    End If
                    If PA.Length > 6 Then
                        If PA(6) = True Then
                            OKButton.Visibility = Visibility.Collapsed
                        End If
                    End If
                End If
                W.CenterOnScreen()
                ' Both texts are upper-cased after GetVar; ReplaceWhere's DBO.GETPYM( and IN(...)
                ' patterns and the later FROM/ORDER BY/GROUP BY search rely on this upper case.
                FMC = GetVar(FMC, "", "", AUID).ToUpper
                FMW = GetVar(FMW, "", "", AUID).ToUpper
                ClearCmdB()
                ' The statement is wrapped as a derived table with two constant 0 columns in
                ' front. Example: FMC "SELECT A FROM T" and FMW "WHERE B=1" give SELECT 0 AS
                ' <XZ>,0 AS ROWINDEX,* FROM (SELECT A FROM T WHERE B=1).
                If FMW = "" Then
                    FMC = ReplaceWhere(FMC)
                    SQL = "SELECT 0 AS " & XZ & ",0 AS ROWINDEX,* FROM (" & FMC & ")"
                Else
                    FMC = ReplaceWhere(FMC)
                    FMW = ReplaceWhere(FMW)
                    SQL = "SELECT 0 AS " & XZ & ",0 AS ROWINDEX,* FROM (" & FMC & " " & FMW & ")"
                End If
                ' The statement is refused when its text contains MASTER, SYSDATABASES or
                ' SYSOBJECTS anywhere, also inside longer names; the progress bar stops and no
                ' query is sent.
                If InStr(SQL.ToUpper, "MASTER") > 0 Or InStr(SQL.ToUpper, "SYSDATABASES") > 0 Or InStr(SQL.ToUpper, "SYSOBJECTS") > 0 Then
                    C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT3 & "E2041", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    PBLoad.IsIndeterminate = False
                    Return
                End If
                ' For VerID 2 the text is also refused when it contains EXEC or SP_, a three-part
                ' name through DBO or "..", OPENQUERY, or any word listed in DJ; each case has its
                ' own message and error code.
                If VerID = 2 Then
                    If InStr(SQL.ToUpper, "EXEC") > 0 Or InStr(SQL.ToUpper, "SP_") > 0 Then
                        C1MessageBox.Show(Application.Current.Resources("C_Add057"), MsgT3 & "E2041", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        PBLoad.IsIndeterminate = False
                        Return
                    End If
                    If InStr(SQL.ToUpper, ".DBO.") > 0 Or InStr(SQL.ToUpper, ".[DBO].") > 0 Or InStr(SQL.ToUpper, "OPENQUERY") > 0 Or InStr(SQL.ToUpper, "..") > 0 Then
                        C1MessageBox.Show(Application.Current.Resources("C_Add058"), MsgT3 & "E2038", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        PBLoad.IsIndeterminate = False
                        Return
                    End If
                    For I As Integer = 1 To DJ.Rows.Count
                        If InStr(SQL.ToUpper, DJ.Rows(I - 1)(0).ToString.ToUpper) > 0 Then
                            C1MessageBox.Show(Application.Current.Resources("C_Add059"), MsgT3 & "E2040", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                            PBLoad.IsIndeterminate = False
                            Return
                        End If
                    Next
                End If
                CmdB.CommandText = SQL
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.CommandType = DbCommandType.Text
                Dim cer As DbCommandExecuteResult = CmdB.Execute
                If cer.ErrMsg = "" Then
                    DD = cer.ReaderResult
                    ' The reader result is released and a collection forced so only DD keeps the
                    ' rows.
                    cer.ReaderResult = Nothing
                    GC.Collect()
                    ' Columns are rebuilt on every load. ROWINDEX gets no column, XZ becomes an
                    ' editable two-way check box, and the rest are chosen by data type: byte
                    ' arrays as images, DateTime as date columns, Decimal as numeric columns, and
                    ' anything else by ISBOOL and ISIMAGE.
                    C1DataGrid.Columns.Clear()
                    For I As Integer = 1 To DD.Columns.Count
                        If DD.Columns.Item(I - 1).ColumnName.ToString <> "ROWINDEX" Then
                            If DD.Columns.Item(I - 1).ColumnName.ToString = XZ Then
                                Dim dcc As New C1.WPF.DataGrid.DataGridCheckBoxColumn
                                Dim db As New Binding("[" & XZ & "]")
                                db.Mode = BindingMode.TwoWay
                                dcc.Header = DD.Columns.Item(I - 1).ColumnName.ToString
                                dcc.Binding = db
                                dcc.IsReadOnly = False
                                ' EditOnSelection lets a selected row's check box be toggled
                                ' without first entering edit mode, which the Up/Down handling in
                                ' C1DataGrid_KeyDown relies on.
                                dcc.EditOnSelection = True
                                C1DataGrid.Columns.Add(dcc)
                            ElseIf DD.Columns.Item(I - 1).DataType.ToString = "System.Byte[]" Then
                                Dim Col As New DataGridImageColumn
                                Col.Header = DF.Rows(I - CC).Item("SOURCEALIAS").ToString
                                Col.CanUserSort = True
                                Col.Width = New C1.WPF.DataGrid.DataGridLength(60)
                                Col.Stretch = Stretch.Fill
                                Col.Binding = New Binding("[" & Col.Header.ToString & "]")
                                C1DataGrid.Columns.Add(Col)
                            ElseIf DD.Columns.Item(I - 1).DataType.ToString = "System.DateTime" Then
                                Dim Col As New DataGridDateTimeColumn
                                Col.DateFormat = C1.WPF.DateTimeEditors.C1DatePickerFormat.Custom
                                Col.Format = "yyyy-MM-dd HH:mm:ss"
                                ' Unnamed expressions come back with names containing "Expr";
                                ' renaming the DD column to SOURCEALIAS before binding keeps the
                                ' binding path, header and EnterList's lookup by alias in step.
                                If InStr(DD.Columns.Item(I - 1).ColumnName, "Expr") > 0 Then
                                    DD.Columns.Item(I - 1).ColumnName = DF.Rows(I - CC).Item("SOURCEALIAS").ToString
                                End If
                                Col.Header = DF.Rows(I - CC).Item("SOURCEALIAS").ToString
                                Col.Binding = New Binding("[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]")
                                ' Hidden fields stay bound but collapsed; only visible ones get
                                ' sort, filter and format settings, and every visible data column
                                ' is read-only so only the check box can be edited.
                                If DF.Rows(I - CC).Item("HIDEFIELD") = True Then
                                    Col.Visibility = Visibility.Collapsed
                                Else
                                    Col.FilterMemberPath = "[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]"
                                    Col.SortMemberPath = "[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]"
                                    Col.Format = DF.Rows(I - 3).Item("FIELDFORMAT")
                                    Col.CanUserSort = True
                                    Col.CanUserFilter = True
                                    Col.IsReadOnly = True
                                End If
                                C1DataGrid.Columns.Add(Col)
                            ElseIf DD.Columns.Item(I - 1).DataType.ToString = "System.Decimal" Then
                                Dim Col As New DataGridNumericColumn
                                If InStr(DD.Columns.Item(I - 1).ColumnName, "Expr") > 0 Then
                                    DD.Columns.Item(I - 1).ColumnName = DF.Rows(I - CC).Item("SOURCEALIAS").ToString
                                End If
                                Col.Header = DF.Rows(I - CC).Item("SOURCEALIAS").ToString
                                Col.Binding = New Binding("[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]")
                                If DF.Rows(I - CC).Item("HIDEFIELD") = True Then
                                    Col.Visibility = Visibility.Collapsed
                                    ' A hidden column filters on XZ rather than its own value.
                                    Col.FilterMemberPath = "[" & XZ & "]"
                                Else
                                    Col.FilterMemberPath = "[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]"
                                    Col.SortMemberPath = "[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]"
                                    Col.Format = DF.Rows(I - CC).Item("FIELDFORMAT")
                                    Col.CanUserSort = True
                                    Col.CanUserFilter = True
                                    Col.IsReadOnly = True
                                End If
                                C1DataGrid.Columns.Add(Col)
                                '绑定文本
                            Else
                                ' Declared without a type so the same Header, Binding, Format and
                                ' visibility assignments below apply to whichever of the three
                                ' column types is created.
                                Dim Col
                                If DF.Rows(I - CC).Item("ISBOOL") = False And DF.Rows(I - CC).Item("ISIMAGE") = False Then
                                    Col = New C1.WPF.DataGrid.DataGridTextColumn
                                ElseIf DF.Rows(I - 3).Item("ISBOOL") = True Then
                                    Col = New C1.WPF.DataGrid.DataGridCheckBoxColumn
                                Else
                                    Col = New DataGridImageColumn
                                    Col.Stretch = Stretch.Fill
                                End If
                                If InStr(DD.Columns.Item(I - 1).ColumnName, "Expr") > 0 Then
                                    DD.Columns.Item(I - 1).ColumnName = DF.Rows(I - CC).Item("SOURCEALIAS").ToString
                                End If
                                Col.Header = DF.Rows(I - CC).Item("SOURCEALIAS").ToString
                                Col.Binding = New Binding("[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]")
                                If DF.Rows(I - CC).Item("HIDEFIELD") = True Then
                                    Col.Visibility = Visibility.Collapsed
                                    Col.FilterMemberPath = "[" & XZ & "]"
                                Else
                                    Col.FilterMemberPath = "[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]"
                                    Col.SortMemberPath = "[" & DD.Columns.Item(I - 1).ColumnName.ToString & "]"
                                    Col.Format = DF.Rows(I - CC).Item("FIELDFORMAT")
                                    Col.CanUserSort = True
                                    Col.CanUserFilter = True
                                    Col.IsReadOnly = True
                                End If
                                C1DataGrid.Columns.Add(Col)
                            End If
                        End If
                    Next
                    ' The grid gets the rows as a list; VIEWTYPE_ItemClick later replaces it with
                    ' filtered sequences of the same rows.
                    C1DataGrid.ItemsSource = DD.Rows.ToList
                    EW.GetLock()
                    ' T_Input is enabled only when the selected cells are not locked; EnterList
                    ' uses this to decide whether typed text may be written back when no row is
                    ' checked.
                    T_Input.IsEnabled = Not EW.ActiveWorksheet.WindowInfo.RangeSelection.Locked
                    T_Input.Text = SV
                    EW.ReleaseLock()
                    If IFD = False Then
                        C1BS.IsEnabled = False
                    End If
                    ' OKButton.Tag is a hand-off between GetDefaultReturn and GetListData:
                    ' whichever finishes first sets it, and the one that finds it already set
                    ' enables OK. On Loaded GetDefaultReturn sets it, so GetListData enables OK;
                    ' on Refresh it is already set.
                    If OKButton.Tag Is Nothing Then
                        OKButton.Tag = "1"
                    Else
                        OKButton.IsEnabled = True
                        PBLoad.IsIndeterminate = False
                    End If
                    PBLoad.IsIndeterminate = False
                    ' The row count shown is that of the grid after binding, between the two
                    ' resource texts.
                    T_Count.Text = Application.Current.Resources("P_Report055") & C1DataGrid.Rows.Count.ToString & Application.Current.Resources("P_Report030")
                Else
                    PBLoad.IsIndeterminate = False
                    MessageBox.Show(cer.ErrMsg, MsgT3 & "E2021", MessageBoxButton.OK)
                End If
                ' The tree is built only for VerID 3 and when DD has the first-level column VT1.
                If DD.Columns.Contains(VT1) And VerID = 3 Then
                    ' The tree queries reuse the list query's source and filter: FR2 runs from the
                    ' first " FROM" (or "FROM") to the end of FMC. Example: FMC "SELECT A,B FROM
                    ' T" gives FR1 = 11 and FR2 = " FROM T"; FMW "WHERE X=1 ORDER BY A" gives OB1
                    ' = 10 and WH = "WHERE X=1 ".
                    Dim FR1 As Integer = InStr(FMC.ToUpper, " FROM")
                    Dim OB1 As Integer = InStr(FMW.ToUpper, " ORDER BY")
                    Dim GB1 As Integer = InStr(FMW.ToUpper, " GROUP BY")
                    Dim FR2 As String = ""
                    Dim WH As String = ""
                    If FR1 = 0 Then
                        FR1 = InStr(FMC.ToUpper, "FROM")
                    End If
                    If OB1 = 0 Then
                        OB1 = InStr(FMW.ToUpper, "ORDER BY")
                    End If
                    If GB1 = 0 Then
                        GB1 = InStr(FMW.ToUpper, "GROUP BY")
                    End If
                    If FR1 > 0 Then
                        FR2 = Mid(FMC, FR1, FMC.Length - FR1 + 1)
                        ' WH keeps FMW up to an ORDER BY or GROUP BY clause so that the GROUP BY
                        ' and ORDER BY built below do not clash with them; when both appear, it is
                        ' cut at GROUP BY.
                        If OB1 = 0 And GB1 = 0 Then
                            WH = FMW
                        ElseIf OB1 > 0 And GB1 = 0 Then
                            WH = Mid(FMW, 1, OB1)
                        ElseIf OB1 = 0 And GB1 > 0 Then
                            WH = Mid(FMW, 1, GB1)
                        Else
                            WH = Mid(FMW, 1, GB1)
                        End If
                    End If
                    If FR1 > 0 Then
                        ClearCmdB()
                        ' Without an order field the level values come from SELECT DISTINCT; with
                        ' one, rows are grouped by VTS1 and ordered by MIN(OT1), so each value
                        ' appears once in the order of its smallest key. Example with IsTP 0, VTS1
                        ' DEPT, OT1 "SEQ ", AD1 "DESC ": SELECT DEPT,MIN(SEQ ) FROM T ... GROUP BY
                        ' DEPT ORDER BY MIN(SEQ )DESC.
                        If OT1 = "" Then
                            If IsTP > 0 Then
                                CmdB.CommandText = "SELECT DISTINCT TOP " & IsTP.ToString & " " & VTS1 & FR2 & WH
                            Else
                                CmdB.CommandText = "SELECT DISTINCT " & VTS1 & FR2 & WH
                            End If
                        Else
                            If IsTP > 0 Then
                                CmdB.CommandText = "SELECT TOP " & IsTP.ToString & " " & VTS1 & ",MIN(" & OT1 & ")" & FR2 & WH & " GROUP BY " & VTS1 & " ORDER BY MIN(" & OT1 & ")" & AD1
                            Else
                                CmdB.CommandText = "SELECT " & VTS1 & ",MIN(" & OT1 & ")" & FR2 & WH & " GROUP BY " & VTS1 & " ORDER BY MIN(" & OT1 & ")" & AD1
                            End If
                        End If
                        CmdB.CommandType = DbCommandType.Text
                        CmdB.ExecuteType = DbExecuteType.Reader
                        Dim cerT1 As DbCommandExecuteResult = CmdB.Execute
                        If cerT1.ErrMsg = "" Then
                            DT1 = cerT1.ReaderResult
                            ' The second level selects VTS1 and VTS2 pairs in the same way; when
                            ' both levels share one order field, MIN is taken once, otherwise the
                            ' order uses both minimums.
                            If VT2 <> "" Then
                                ClearCmdB()
                                If OT2 = "" Then
                                    If IsTP > 0 Then
                                        CmdB.CommandText = "SELECT DISTINCT TOP " & IsTP.ToString & " " & VTS1 & "," & VTS2 & FR2 & WH
                                    Else
                                        CmdB.CommandText = "SELECT DISTINCT " & VTS1 & "," & VTS2 & FR2 & WH
                                    End If
                                Else
                                    If IsTP > 0 Then
                                        If OT1 = OT2 Then
                                            CmdB.CommandText = "SELECT TOP " & IsTP.ToString & " " & VTS1 & "," & VTS2 & ",MIN(" & OT1 & ")" & FR2 & WH & " GROUP BY " & VTS1 & "," & VTS2 & " ORDER BY MIN(" & OT1 & ")" & AD1
                                        Else
                                            CmdB.CommandText = "SELECT TOP " & IsTP.ToString & " " & VTS1 & "," & VTS2 & ",MIN(" & OT1 & "),MIN(" & OT2 & ")" & FR2 & WH & " GROUP BY " & VTS1 & "," & VTS2 & " ORDER BY MIN(" & OT1 & ")" & AD1 & ",MIN(" & OT2 & ")" & AD2
                                        End If
                                    Else
                                        If OT1 = OT2 Then
                                            CmdB.CommandText = "SELECT " & VTS1 & "," & VTS2 & ",MIN(" & OT1 & ")" & FR2 & WH & " GROUP BY " & VTS1 & "," & VTS2 & " ORDER BY MIN(" & OT1 & ")" & AD1
                                        Else
                                            CmdB.CommandText = "SELECT " & VTS1 & "," & VTS2 & ",MIN(" & OT1 & "),MIN(" & OT2 & ")" & FR2 & WH & " GROUP BY " & VTS1 & "," & VTS2 & " ORDER BY MIN(" & OT1 & ")" & AD1 & ",MIN(" & OT2 & ")" & AD2
                                        End If
                                    End If
                                End If
                                CmdB.CommandType = DbCommandType.Text
                                CmdB.ExecuteType = DbExecuteType.Reader
                                Dim cerT2 As DbCommandExecuteResult = CmdB.Execute
                                If cerT2.ErrMsg = "" Then
                                    DT2 = cerT2.ReaderResult
                                    cerT2.ReaderResult = Nothing
                                    cerT2 = Nothing
                                    GC.Collect()
                                Else
                                    C1MessageBox.Show(cerT2.ErrMsg, MsgT3 & "E2086", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                    Exit Sub
                                End If
                            End If
                            ' Builds the tree: a root tagged "0" with the C_List005 text, one
                            ' child tagged "1" per DT1 value, and under each child the DT2 pairs
                            ' whose first value equals it, tagged "2". The tags drive
                            ' VIEWTYPE_ItemClick; each first-level node scans all of DT2.
                            VIEWTYPE.Items.Clear()
                            Dim T As New C1TreeViewItem
                            T.Header = Application.Current.Resources("C_List005")
                            T.Tag = "0"
                            T.HorizontalAlignment = HorizontalAlignment.Left
                            T.IsExpanded = True
                            VIEWTYPE.Items.Add(T)
                            For I As Integer = 1 To DT1.Rows.Count
                                Dim ST As New C1TreeViewItem
                                ST.Header = DT1.Rows(I - 1)(0)
                                ST.Tag = "1"
                                ST.HorizontalAlignment = HorizontalAlignment.Left
                                T.Items.Add(ST)
                                If VT2 <> "" Then
                                    For I2 As Integer = 1 To DT2.Rows.Count
                                        If DT2.Rows(I2 - 1)(0) = ST.Header Then
                                            Dim SST As New C1TreeViewItem
                                            SST.Header = DT2.Rows(I2 - 1)(1)
                                            SST.Tag = "2"
                                            SST.HorizontalAlignment = HorizontalAlignment.Left
                                            SST.IsExpanded = False
                                            ST.Items.Add(SST)
                                        End If
                                    Next
                                End If
                            Next
                            cerT1.ReaderResult = Nothing
                            cerT1 = Nothing
                            GC.Collect()
                        Else
                            C1MessageBox.Show(cerT1.ErrMsg, MsgT3 & "E2085", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The lock may still be held from ReplaceWhere or the FT check when the exception
                ' is thrown, so it is released here before the message.
                If EW.ActiveWorkbookSet.HasLock Then EW.ReleaseLock()
                PBLoad.IsIndeterminate = False
                MessageBox.Show(ex.Message, MsgT3 & "E2019", MessageBoxButton.OK)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Replaces every reference to a report field in the SQL text with its current sheet value. For
    ''' each DT row the forms 本报表.TN.CN and 本报表.[TN].[CN] are first reduced to 本报表.[CN]; the value
    ''' then comes from the range named CN. The lock is held for the whole loop and released at the
    ''' end; if a lookup throws, GetListData's handler releases it.
    ''' </summary>
    Private Function ReplaceWhere(ByVal FW As String) As String
        EW.GetLock()
        Dim TN, CN, SQ As String
        Dim TT As Integer
        For I As Integer = 1 To DT.Rows.Count
            TN = DT.Rows(I - 1)("TABLENAME").ToString
            CN = DT.Rows(I - 1)("FIELDNAME").ToString
            SQ = DT.Rows(I - 1)("DATATYPE").ToString
            TT = DT.Rows(I - 1)("TABLETYPE")
            ' Example: TN ORDERS and CN QTY turn 本报表.ORDERS.QTY into 本报表.[QTY], so only the
            ' bracketed form needs a value below.
            FW = Replace(FW, "本报表." & TN & "." & CN, "本报表.[" & CN & "]")
            FW = Replace(FW, "本报表.[" & TN & "].[" & CN & "]", "本报表.[" & CN & "]")
            ' Single-cell number fields: an empty cell gives 0, a numeric cell gives its number
            ' unquoted, and any other content is quoted with its quotes doubled.
            If TT = 1 And (SQ = "整数型" Or SQ = "小数型") Then
                If Range(CN).Cells(0, 0).Value Is Nothing Then
                    FW = Replace(FW, "本报表.[" & CN & "]", 0)
                ElseIf Range(CN).Cells(0, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                    FW = Replace(FW, "本报表.[" & CN & "]", Range(CN).Cells(0, 0).Value.ToString)
                Else
                    FW = Replace(FW, "本报表.[" & CN & "]", "'" & Replace(Range(CN).Cells(0, 0).Value.ToString, "'", "''") & "'")
                End If
            ElseIf TT = 1 And SQ = "日期型" Then
                If Range(CN).Cells(0, 0).Value Is Nothing Then
                    FW = Replace(FW, "本报表.[" & CN & "]", " '' ")
                ElseIf Range(CN).Cells(0, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                    FW = Replace(FW, "本报表.[" & CN & "]", "'" & Format(EW.ActiveWorkbook.NumberToDateTime(CDbl(Range(CN).Cells(0, 0).Value)), "yyyy-MM-dd HH:mm:ss") & "'")
                Else
                    FW = Replace(FW, "本报表.[" & CN & "]", "'" & Replace(Range(CN).Cells(0, 0).Value.ToString, "'", "''") & "'")
                End If
            ElseIf TT = 1 Then
                If Range(CN).Cells(0, 0).Value Is Nothing Then
                    FW = Replace(FW, "本报表.[" & CN & "]", " '' ")
                ElseIf Range(CN).Cells(0, 0).Value.ToString = "" Then
                    FW = Replace(FW, "本报表.[" & CN & "]", " '' ")
                Else
                    ' Other single-cell fields are quoted with inner quotes doubled; an empty cell
                    ' or empty text gives ''.
                    Dim CV As String = Replace(Range(CN).Cells(0, 0).Value.ToString, "'", "''")
                    FW = Replace(FW, "本报表.[" & CN & "]", "'" & CV & "'")
                    ' After quoting, a LIKE pattern has extra quotes that these replacements
                    ' remove. Example with value abc: '%本报表.[NAME]%' first becomes '%'abc'%', and
                    ' this line turns it into '%abc%'.
                    FW = Replace(FW, "%'" & CV & "'%", "%" & CV & "%")
                    ' Example with value abc: '%本报表.[NAME]' becomes '%'abc'' and then '%abc'; the
                    ' following lines handle the pattern with % at the end and the variants with
                    ' spaces.
                    FW = Replace(FW, "%'" & CV & "'", "%" & CV & "")
                    FW = Replace(FW, "'" & CV & "'%", CV & "%")
                    FW = Replace(FW, "'%" & CV & "'", "%" & CV & "")
                    FW = Replace(FW, "% '" & CV & "' %", "% " & CV & " %")
                End If
            Else
                ' Detail columns are expanded only when the text refers to them; the loop's SR is
                ' a local counter and does not change the SR field.
                Dim info As String = ""
                If InStr(FW, "本报表.[" & CN & "]") > 0 Then
                    If IWD = False Then
                        ' Each non-empty cell becomes a quoted item followed by a comma, dates
                        ' formatted as in the single-cell case. Example: cells A, empty, B give
                        ' 'A','B' after the last comma is cut; when every cell is empty the
                        ' reference becomes ''.
                        For SR As Integer = 1 To Range(CN).RowCount
                            If Not Range(CN).Cells(SR - 1, 0).Value Is Nothing Then
                                If SQ = "日期型" Then
                                    If Range(CN).Cells(SR - 1, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                                        info = info & "'" & Format(EW.ActiveWorkbook.NumberToDateTime(CDbl(Range(CN).Cells(SR - 1, 0).Value)), "yyyy-MM-dd HH:mm:ss") & "',"
                                    Else
                                        info = info & "'" & Replace(Range(CN).Cells(SR - 1, 0).Value.ToString, "'", "''") & "',"
                                    End If
                                Else
                                    info = info & "'" & Replace(Range(CN).Cells(SR - 1, 0).Value.ToString, "'", "''") & "',"
                                End If
                            End If
                        Next
                        If info.Length > 0 Then
                            info = Microsoft.VisualBasic.Left(info, info.Length - 1)
                        End If
                        If info = "" Then
                            FW = Replace(FW, "本报表.[" & CN & "]", " '' ")
                        Else
                            FW = Replace(FW, "本报表.[" & CN & "]", info)
                        End If
                    Else
                        ' The list is built the same way, but here it is substituted only inside
                        ' IN(...) and NOT IN(...) in the spaced forms listed; each of these
                        ' replacements upper-cases the whole statement, including values already
                        ' filled in.
                        EW.ActiveWorkbookSet.GetLock()
                        For SR As Integer = 1 To Range(CN).RowCount
                            If Not Range(CN).Cells(SR - 1, 0).Value Is Nothing Then
                                If SQ = "日期型" Then
                                    If Range(CN).Cells(SR - 1, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                                        info = info & "'" & Format(EW.ActiveWorkbook.NumberToDateTime(CDbl(Range(CN).Cells(SR - 1, 0).Value)), "yyyy-MM-dd HH:mm:ss") & "',"
                                    Else
                                        info = info & "'" & Replace(Range(CN).Cells(SR - 1, 0).Value.ToString, "'", "''") & "',"
                                    End If
                                Else
                                    info = info & "'" & Replace(Range(CN).Cells(SR - 1, 0).Value.ToString, "'", "''") & "',"
                                End If
                            End If
                        Next
                        If info.Length > 0 Then
                            info = Microsoft.VisualBasic.Left(info, info.Length - 1)
                        End If
                        If info <> "" Then
                            FW = Replace(FW.ToUpper, "NOT IN(本报表.[" & CN & "])", "NOT IN(" & info & ")")
                            FW = Replace(FW.ToUpper, "NOT IN( 本报表.[" & CN & "] )", "NOT IN( " & info & " )")
                            FW = Replace(FW.ToUpper, "NOT IN (本报表.[" & CN & "])", "NOT IN (" & info & ")")
                            FW = Replace(FW.ToUpper, "NOT IN ( 本报表.[" & CN & "] )", "NOT IN ( " & info & " )")
                            FW = Replace(FW.ToUpper, "IN(本报表.[" & CN & "])", "IN(" & info & ")")
                            FW = Replace(FW.ToUpper, "IN( 本报表.[" & CN & "] )", "IN( " & info & " )")
                        End If
                        ' Remaining references take the value in the selected row: the index is
                        ' the selection row minus the range's first row. Example: CN starting at
                        ' row 10 with the selection on row 13 reads cell index 3. An empty cell
                        ' gives 0 for number types and '' otherwise.
                        If Not Range(CN).Cells(EW.RangeSelection.Row - Range(CN).Row, 0).Value Is Nothing Then
                            If SQ = "日期型" Then
                                If Range(CN).Cells(EW.RangeSelection.Row - Range(CN).Row, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                                    info = EW.ActiveWorkbook.NumberToDateTime(CDbl(Range(CN).Cells(EW.RangeSelection.Row - Range(CN).Row, 0).Value)).ToString
                                Else
                                    info = Range(CN).Cells(EW.RangeSelection.Row - Range(CN).Row, 0).Value.ToString
                                End If
                            Else
                                info = Range(CN).Cells(EW.RangeSelection.Row - Range(CN).Row, 0).Value.ToString

                            End If
                        Else
                            info = ""
                        End If
                        If info = "" Then
                            If SQ = "整数型" Or SQ = "小数型" Then
                                FW = Replace(FW, "本报表.[" & CN & "]", " 0 ")
                            Else
                                FW = Replace(FW, "本报表.[" & CN & "]", " '' ")
                            End If
                        Else
                            FW = Replace(FW, "本报表.[" & CN & "]", "'" & Replace(info, "'", "''") & "'")
                        End If
                        EW.ActiveWorkbookSet.ReleaseLock()
                    End If
                End If
                '明细区域需要循环取值
            End If
        Next
        EW.ReleaseLock()
        ' The DBO qualifier is dropped from GETPYM calls; this matches only the upper-case text
        ' GetListData passes in.
        FW = Replace(FW, "DBO.GETPYM(", "GETPYM(")
        Return FW
    End Function

    ''' <summary>
    ''' Loads, in one batch, the field list, the formula settings joined with the fill table's NOTRC
    ''' flag and, for VerID 3, up to two tree levels ordered by SEQ; the results arrive as
    ''' ReaderDataSet(0), (1) and (2) in that order.
    ''' </summary>
    Private Sub GetDefaultReturn()
        SQL = "SELECT * FROM SYS_FORMULA_LIST WHERE FID='" & Replace(FID, "'", "''") & "' ORDER BY ID;"
        SQL = SQL & "SELECT F.FORMULANAME,F.FORMULACONTENT,F.FORMULAWHERE,F.FILLTABLE,F.ISCLEARFILL,F.ISFILLDETAIL,F.ISTOP,F.ISMS,F.LISTWC,F.ISSINGLE,T.NOTRC FROM SYS_FORMULA F LEFT OUTER JOIN SYS_TABLE T ON F.FILLTABLE = T.TABLENAME WHERE F.FID='" & Replace(FID, "'", "''") & "';"
        If VerID = 3 Then
            SQL = SQL & "SELECT SOFIELD,SAFIELD,OBFIELD,AD FROM SYS_FORMULA_LIST_TREE WHERE FID='" & Replace(FID, "'", "''") & "' ORDER BY SEQ;"
        End If
        ClearCmdB()
        CmdB.CommandText = SQL
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        Dim cer As DbCommandExecuteResult = CmdB.Execute
        If cer.ErrMsg = "" Then
            DF = cer.ReaderDataSet(0)
            DN = cer.ReaderDataSet(1)
            If VerID = 3 Then
                ' The first tree row defines level one and a second row, if present, level two;
                ' any later rows are not read. Setting SP1 and SP2 widths makes room for the tree
                ' beside the grid.
                If cer.ReaderDataSet(2).Rows.Count > 0 Then
                    VT1 = cer.ReaderDataSet(2).Rows(0)("SAFIELD").ToString.ToUpper
                    VTS1 = cer.ReaderDataSet(2).Rows(0)("SOFIELD")
                    ' With an empty OBFIELD, OT1 and AD1 stay empty and the level-one query falls
                    ' back to SELECT DISTINCT.
                    If cer.ReaderDataSet(2).Rows(0)("OBFIELD") <> "" Then
                        OT1 = cer.ReaderDataSet(2).Rows(0)("OBFIELD") + " "
                        AD1 = cer.ReaderDataSet(2).Rows(0)("AD") + " "
                    End If
                    SP1.Width = New GridLength(50)
                    SP2.Width = New GridLength(80, GridUnitType.Star)
                    If cer.ReaderDataSet(2).Rows.Count > 1 Then
                        VT2 = cer.ReaderDataSet(2).Rows(1)("SAFIELD").ToString.ToUpper
                        VTS2 = cer.ReaderDataSet(2).Rows(1)("SOFIELD")
                        If cer.ReaderDataSet(2).Rows(1)("OBFIELD") <> "" Then
                            OT2 = cer.ReaderDataSet(2).Rows(1)("OBFIELD") + " "
                            AD2 = cer.ReaderDataSet(2).Rows(1)("AD") + " "
                        End If
                    End If
                End If
            End If
            ' NOTRC True disables the copy-count control C1BS, which in EnterList stops new detail
            ' rows being inserted and drops choices that do not fit.
            If DN.Rows(0).Item("NOTRC") IsNot Nothing AndAlso IsDBNull(DN.Rows(0).Item("NOTRC")) = False Then
                If DN.Rows(0).Item("NOTRC") = True Then
                    C1BS.IsEnabled = False
                End If
            End If
            cer.ReaderDataSet = Nothing
            cer.ReaderResult = Nothing
            cer = Nothing
            GC.Collect()
            ' Same hand-off as in GetListData: on Loaded this runs first and only sets the Tag,
            ' leaving OK to be enabled by GetListData.
            If OKButton.Tag Is Nothing Then
                OKButton.Tag = 1
            Else
                OKButton.IsEnabled = True
                PBLoad.IsIndeterminate = False
            End If
        Else
            PBLoad.IsIndeterminate = False
            C1MessageBox.Show(cer.ErrMsg, MsgT3 & "E2028", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        W.Close()
    End Sub

    ''' <summary>
    ''' Reruns the whole load, including ReplaceWhere, so the query picks up the sheet's current
    ''' values; the button is disabled while it runs.
    ''' </summary>
    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs) Handles Refresh.Click
        PBLoad.IsIndeterminate = True
        Refresh.IsEnabled = False
        GetListData()
        Refresh.IsEnabled = True
    End Sub
    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        EnterList()
    End Sub
    ''' <summary>
    ''' Writes the chosen rows into the sheet, then closes the window. CS is built from the XZ
    ''' column when empty; IFD False writes into single cells, IFD True writes down the detail rows
    ''' of FT starting at SR. With nothing chosen, T_Input's text goes into the selection, or a
    ''' message appears when the selection is locked.
    ''' </summary>
    Private Sub EnterList()
        Dim X As Integer
        Try
            ' In single mode, with IFD and IMS both False, only the first checked row is kept;
            ' otherwise every checked row is added in grid order.
            If CS.Count = 0 Then
                For I As Integer = 1 To DD.Rows.Count
                    If IFD = False And IMS = False Then
                        If DD.Rows(I - 1).Item(XZ) = True Then
                            CS.Add(I - 1, "S" & (I - 1).ToString)
                            Exit For
                        End If
                    Else
                        If DD.Rows(I - 1).Item(XZ) = True Then
                            CS.Add(I - 1, "S" & (I - 1).ToString)
                        End If
                    End If
                Next
            End If
            ' The grid is unbound before writing, so the rows it shows no longer follow DD during
            ' the sheet updates.
            C1DataGrid.ItemsSource = Nothing
            If CS.Count > 0 Then
                If IFD = False Then
                    EW.GetLock()
                    ' Each DF row with DEFAULTRETURN set copies the DD column named by its
                    ' upper-cased SOURCEALIAS into the range named by FILLFIELD with brackets
                    ' removed; a FILLFIELD of "无" or an alias missing from DD is skipped.
                    For I As Integer = 1 To DF.Rows.Count
                        If DF.Rows(I - 1)("DEFAULTRETURN") = True Then
                            Dim SC As String = DF.Rows(I - 1)("SOURCE").ToString
                            Dim DA As String = DF.Rows(I - 1)("SOURCEALIAS").ToString.ToUpper
                            F = DF.Rows(I - 1)("FILLFIELD").ToString
                            F = Replace(F, "[", "")
                            F = Replace(F, "]", "")
                            If DD.Columns.IndexOf(DA) <> -1 And F <> "无" Then
                                If IsProtect Then
                                    ProtectExcel(0, EW.ActiveWorkbook)
                                End If
                                If IMS = False Then
                                    ' Without IMS only the first choice, CS(1), is written, and a
                                    ' cell holding a formula is never overwritten.
                                    If Not DD.Rows(CS(1))(DA) Is Nothing Then
                                        If Not Range(F).Cells(0, 0).HasFormula Then
                                            If DD.Rows(CS(1))(DA).GetType.ToString = "System.Byte[]" Then
                                                Dim img As Byte() = DD.Rows(CS(1))(DA)
                                                ' A byte array is placed as a picture inset 1.5
                                                ' points into the cell and 2 points smaller; its
                                                ' GUID name is stored in the cell, hidden by the
                                                ' ";;;" format, and recorded in DI with its bytes. A
                                                ' failure while adding the picture is ignored and
                                                ' the cell is left unchanged.
                                                Dim L As Double = EW.ActiveWorksheet.WindowInfo.ColumnToPoints(Range(F).Column) + 1.5
                                                Dim T As Double = EW.ActiveWorksheet.WindowInfo.RowToPoints(Range(F).Row) + 1.5
                                                Dim W As Double = Range(F).Width - 2
                                                Dim H As Double = Range(F).Height - 2
                                                Try
                                                    Dim IP As IShape = EW.ActiveWorksheet.Shapes.AddPicture(img, L, T, W, H)
                                                    IP.Locked = False
                                                    IP.Name = Guid.NewGuid.ToString
                                                    Range(F).Cells(0, 0).Value = IP.Name
                                                    Range(F).Cells(0, 0).NumberFormat = ";;;"
                                                    Dim R1 As DataRow = DI.NewRow
                                                    R1.Item("FILEID") = IP.Name
                                                    R1.Item("FIELDNAME") = F
                                                    R1.Item("IMGDATA") = img
                                                    DI.Rows.Add(R1)
                                                Catch ex As Exception
                                                End Try
                                            Else
                                                Dim CV As String = DD.Rows(CS(1))(DA).ToString
                                                ' For a picture field the shape named by the cell's
                                                ' old value is deleted first, so replacing the value
                                                ' does not leave the old shape on the sheet.
                                                If Me.ImgList.Contains(F) Then
                                                    If Not Range(F).Cells(0, 0).Value Is Nothing Then
                                                        Dim SN As String = Range(F).Cells(0, 0).Value.ToString
                                                        If Not EW.ActiveWorksheet.Shapes(SN) Is Nothing Then
                                                            EW.ActiveWorksheet.Shapes(SN).Delete()
                                                        End If
                                                    End If
                                                End If
                                                Range(F).Cells(0, 0).Value = CV
                                                If Me.ImgList.Contains(F) Then
                                                    FileImg(EW.ActiveWorkbook, Range, F, "FI", CV, 0, DI, "1", IsWF, WFEF, EW.ActiveWorksheet.ProtectContents)
                                                End If
                                            End If
                                        End If
                                    Else
                                        Range(F).ClearContents()
                                    End If
                                Else
                                    ' With IMS, the values of all choices are joined with commas
                                    ' into the first cell. Example: choices with A and B give
                                    ' "A,B"; if none has a value, the range is cleared.
                                    Dim VV As String = ""
                                    For C As Integer = 1 To CS.Count
                                        If Not DD.Rows(CS(C))(DA) Is Nothing Then
                                            VV = VV & DD.Rows(CS(C))(DA).ToString & ","
                                        End If
                                    Next
                                    If VV = "" Then
                                        Range(F).ClearContents()
                                    Else
                                        If Not Range(F).Cells(0, 0).HasFormula Then
                                            Range(F).Cells(0, 0).Value = Microsoft.VisualBasic.Left(VV, VV.Length - 1)
                                        End If
                                    End If
                                End If
                                If IsProtect Then
                                    ProtectExcel(True, EW.ActiveWorkbook)
                                End If
                            End If
                        End If
                    Next
                    EW.ReleaseLock()
                Else
                    ' Detail fill: merged fields are split and, if needed, rows are inserted
                    ' before any value is written. LR is the number of rows from SR to the end of
                    ' FT. Example: FT at Row 10 with RowCount 5 and SR 12 gives LR = 10 + 5 - 12 =
                    ' 3.
                    EW.GetLock()
                    If IsProtect Then
                        ProtectExcel(0, EW.ActiveWorkbook)
                    End If
                    UnMergeField(EW.ActiveWorkbook, Mblist)
                    Dim RC As Integer = Range(FT).RowCount
                    Dim LR As Integer = Range(FT).Row + RC - SR
                    ' Rows are inserted only when the choices times the copy count exceed LR, C1BS
                    ' is enabled and IMS is off. Row values are zero-based while AR is an A1 row
                    ' address, so SR + 1 names the sheet row SR. Example: SR 12, four choices,
                    ' count 1, LR 3 give AR "13:13" and DR = 12 + 4 - 3 - 10 = 3.
                    If CS.Count * C1BS.Value > LR And C1BS.IsEnabled = True And IMS = False Then
                        Dim AR As String
                        Dim DR As Integer
                        ' When SR is the first row of FT the inserted block starts one row lower
                        ' and DR is one larger than in the other case.
                        If SR = Range(FT).Row Then
                            AR = (SR + 2).ToString & ":" & (SR + CS.Count * C1BS.Value - LR + 1).ToString
                            DR = CInt(SR + CS.Count * C1BS.Value - LR - Range(FT).Row + 1)
                        Else
                            AR = (SR + 1).ToString & ":" & (SR + CS.Count * C1BS.Value - LR).ToString
                            DR = CInt(SR + CS.Count * C1BS.Value - LR - Range(FT).Row)
                        End If
                        ' The change handler is detached so the insert, the copy of row DR of FT
                        ' over the new rows and the clearing by SpecialCells run without it; it is
                        ' attached again right after.
                        RemoveHandler EW.RangeChanged, AddressOf RP.ExcelView_RangeChanged
                        UnMerge(True, EW.ActiveWorkbook, MaList)
                        Range(AR).EntireRow.Insert(1)
                        Range(FT).Cells(DR, 0).EntireRow.Copy(Range(AR).EntireRow, 0, 0, False, False)
                        UnMerge(False, EW.ActiveWorkbook, MaList)
                        SpecialCells(Range(AR).Offset(1, 0).EntireRow, FT, "DConst", "Clear", Mblist, EW.ActiveWorkbook)
                        AddHandler EW.RangeChanged, AddressOf RP.ExcelView_RangeChanged
                    End If
                    ' With C1BS disabled and IMS off, choices beyond the LR rows available are
                    ' removed from the end. Example: five choices and LR 3 remove the last two.
                    If C1BS.IsEnabled = False And IMS = False Then
                        For I As Integer = 1 To CS.Count - LR
                            CS.Remove(CS.Count)
                        Next
                    End If
                    If IsProtect Then
                        ProtectExcel(1, EW.ActiveWorkbook)
                    End If
                    EW.ReleaseLock()
                    ' Each choice is written C1BS.Value times on consecutive rows; X counts the
                    ' rows written so far, and the target cell index is SR - Range(F).Row + X - 1.
                    ' Example: F starting at row 10 and SR 12 write the first row at index 2 (row
                    ' 12) and the next at index 3. The lock is taken once per choice.
                    For A As Integer = 1 To CS.Count
                        EW.GetLock()
                        Dim CI As Double = C1BS.Value
                        For B As Double = 1 To CI
                            X = X + 1
                            For I As Integer = 1 To DF.Rows.Count
                                If DF.Rows(I - 1)("DEFAULTRETURN") = True Then
                                    Dim SC As String = DF.Rows(I - 1)("SOURCE").ToString
                                    Dim DA As String = DF.Rows(I - 1)("SOURCEALIAS").ToString.ToUpper
                                    F = DF.Rows(I - 1)("FILLFIELD").ToString
                                    F = Replace(F, "[", "")
                                    F = Replace(F, "]", "")
                                    If DD.Columns.IndexOf(DA) <> -1 And F <> "无" Then
                                        If IsProtect Then
                                            ProtectExcel(0, EW.ActiveWorkbook)
                                        End If
                                        If IMS = False Then
                                            If Not DD.Rows(CS(A))(DA) Is Nothing Then
                                                If Not Range(F).Cells(SR - Range(F).Row + X - 1, 0).HasFormula Then
                                                    ' A byte array's ToString is "System.Byte[]", so
                                                    ' this text test catches picture values.
                                                    If DD.Rows(CS(A))(DA).ToString = "System.Byte[]" Then
                                                        Dim img As Byte() = DD.Rows(CS(A))(DA)
                                                        Dim L As Double = EW.ActiveWorksheet.WindowInfo.ColumnToPoints(Range(F).Cells(SR - Range(F).Row + X - 1, 0).Column) + 1.5
                                                        Dim T As Double = EW.ActiveWorksheet.WindowInfo.RowToPoints(Range(F).Cells(SR - Range(F).Row + X - 1, 0).Row) + 1.5
                                                        Dim W As Double = Range(F).Width - 2
                                                        Dim H As Double = Range(F).Cells(SR - Range(F).Row + X - 1, 0).Height - 2
                                                        Try
                                                            Dim IP As IShape = EW.ActiveWorksheet.Shapes.AddPicture(img, L, T, W, H)
                                                            IP.Locked = False
                                                            IP.Name = Guid.NewGuid.ToString
                                                            Range(F).Cells(SR - Range(F).Row + X - 1, 0).Value = IP.Name
                                                            Range(F).Cells(SR - Range(F).Row + X - 1, 0).NumberFormat = ";;;"
                                                            Dim R1 As DataRow = DI.NewRow
                                                            R1.Item("FILEID") = IP.Name
                                                            R1.Item("FIELDNAME") = F
                                                            R1.Item("IMGDATA") = img
                                                            DI.Rows.Add(R1)
                                                        Catch ex As Exception
                                                        End Try
                                                    Else
                                                        Dim CV As String = DD.Rows(CS(A))(DA).ToString
                                                        Dim PP As Integer = SR - Range(F).Row + X - 1
                                                        If Me.ImgList.Contains(F) Then
                                                            If Not Range(F).Cells(PP, 0).Value Is Nothing Then
                                                                Dim SN As String = Range(F).Cells(PP, 0).Value.ToString
                                                                If Not EW.ActiveWorksheet.Shapes(SN) Is Nothing Then
                                                                    EW.ActiveWorksheet.Shapes(SN).Delete()
                                                                End If
                                                            End If
                                                        End If
                                                        Range(F).Cells(PP, 0).Value = CV
                                                        If Me.ImgList.Contains(F) Then
                                                            FileImg(EW.ActiveWorkbook, Range, F, "FI", CV, PP, DI, "1", IsWF, WFEF, EW.ActiveWorksheet.ProtectContents)
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                Range(F).Cells(SR - Range(F).Row + X - 1, 0).ClearContents()
                                            End If
                                        Else
                                            ' With IMS the joined value of all choices goes into
                                            ' row SR only, so every pass of the loops writes the
                                            ' same cell with the same text.
                                            Dim VV As String = ""
                                            For C As Integer = 1 To CS.Count
                                                If Not DD.Rows(CS(C))(DA) Is Nothing Then
                                                    VV = VV & DD.Rows(CS(C))(DA).ToString & ","
                                                End If
                                            Next
                                            If VV = "" Then
                                                Range(F).Cells(SR - Range(F).Row, 0).ClearContents()
                                            Else
                                                If Not Range(F).Cells(SR - Range(F).Row, 0).HasFormula Then
                                                    Range(F).Cells(SR - Range(F).Row, 0).Value = Microsoft.VisualBasic.Left(VV, VV.Length - 1)
                                                End If
                                            End If
                                        End If
                                        If IsProtect Then
                                            ProtectExcel(True, EW.ActiveWorkbook)
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        EW.ReleaseLock()
                    Next
                    ' Merged fields are restored with the change handler detached, as for the row
                    ' insertion above.
                    RemoveHandler EW.RangeChanged, AddressOf RP.ExcelView_RangeChanged
                    MergeField(EW.ActiveWorkbook, Mblist)
                    AddHandler EW.RangeChanged, AddressOf RP.ExcelView_RangeChanged
                End If
            Else
                ' Nothing chosen: a locked selection gets an information message, the grid is
                ' rebound and the window stays open; otherwise the typed text replaces the
                ' selection's value.
                If T_Input.IsEnabled = False Then
                    C1MessageBox.Show(Application.Current.Resources("C_List006"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                    C1DataGrid.ItemsSource = DD.Rows
                    Exit Sub
                Else
                    EW.GetLock()
                    EW.ActiveWorksheet.WindowInfo.RangeSelection.Value = T_Input.Text
                    EW.ReleaseLock()
                End If
            End If
        Catch ex As Exception
            ' After a failure the handler is removed and then added, so it ends up attached once
            ' whether or not the failure hit while it was detached. An "Invalid range reference"
            ' message names the alias in F, and a partial merged cell gets its own warning.
            If EW.ActiveWorkbookSet.HasLock Then
                EW.ReleaseLock()
            End If
            RemoveHandler EW.RangeChanged, AddressOf RP.ExcelView_RangeChanged
            AddHandler EW.RangeChanged, AddressOf RP.ExcelView_RangeChanged
            If InStr(ex.Message, "Invalid range reference") > 0 Then
                C1MessageBox.Show("模板格式中不存在[" & F & "]别名，请管理员重新保存管理数据表！", MsgT3 & "E2022", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Else
                If InStr(ex.Message, "Operation is not valid for a partial merged cell") > 0 Then
                    C1MessageBox.Show("明细表区域前后存在合并区域，请在管理数据表中指定此合并单元格地址。", MsgT3 & "E2022", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    C1MessageBox.Show(ex.Message, MsgT3 & "E2022", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            End If
        End Try
        ' Reached after a write and after a failure alike, so the window closes in both cases.
        W.Close()
    End Sub
    ''' <summary>
    ''' Focusing the search box sets the grid to combine filters with Or.
    ''' </summary>
    Private Sub T_Find_GotFocus(sender As Object, e As RoutedEventArgs) Handles T_Find.GotFocus
        C1DataGrid.FiltersCombination = DataGridFilterCombination.Or
    End Sub
    ''' <summary>
    ''' Enter clears aa.Filter, sets the grid's filter combination to None, then applies the search
    ''' text; Down moves focus to the grid and selects the first row if there is one.
    ''' </summary>
    Private Sub T_Find_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles T_Find.KeyDown
        If e.Key = Key.Enter Then
            aa.Filter = ""
            C1DataGrid.FiltersCombination = DataGridFilterCombination.None
            aa.Filter = T_Find.Text
            Return
        End If
        If e.Key = Key.Down Then
            C1DataGrid.Focus()
            If C1DataGrid.Rows.Count > 0 Then
                C1DataGrid.SelectedIndex = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' And binds tighter than Or, so this runs in single mode (IFD and IMS both False) or when ISG
    ''' is set. All check marks are cleared before the edit so at most the edited row ends up
    ''' checked.
    ''' </summary>
    Private Sub C1DataGrid_BeginningEdit(sender As Object, e As C1.WPF.DataGrid.DataGridBeginningEditEventArgs) Handles C1DataGrid.BeginningEdit
        If IFD = False And IMS = False Or ISG = True Then
            For I As Integer = 1 To DD.Rows.Count
                DD.Rows(I - 1).Item(XZ) = False
            Next
        End If
    End Sub
    Private Sub C1DataGrid_CommittedRowEdit(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles C1DataGrid.CommittedRowEdit
        ' Same condition as BeginningEdit; after the commit every row other than the selected
        ' index is unchecked, keeping a single check.
        If IFD = False And IMS = False Or ISG = True Then
            For I As Integer = 1 To DD.Rows.Count
                If I - 1 <> C1DataGrid.SelectedIndex Then
                    DD.Rows(I - 1).Item(XZ) = False
                End If
            Next
        End If
    End Sub
    Private Sub CheckAll_Click(sender As Object, e As RoutedEventArgs) Handles CheckAll.Click
        ' Check-all works only in multi mode (IFD or IMS set) without ISG; it sets XZ on every row
        ' currently shown in the grid.
        If (IFD = True Or IMS = True) And ISG = False Then
            For I As Integer = 1 To C1DataGrid.Rows.Count
                C1DataGrid.Rows(I - 1).DataItem(XZ) = CheckAll.IsChecked
            Next
        End If
    End Sub
    ''' <summary>
    ''' Maps each row to a new T by copying columns into public properties of the same name;
    ''' properties without a matching column keep their default, and T needs a parameterless
    ''' constructor for Activator.CreateInstance.
    ''' </summary>
    Public Shared Function DataTableToEntityList(Of T)(ByVal table As DataTable) As List(Of T)
        Dim list As New List(Of T)
        Dim entityPis() As PropertyInfo = GetType(T).GetProperties
        For Each row As DataRow In table.Rows
            Dim entity As T = Activator.CreateInstance(Of T)
            For Each pi As PropertyInfo In entityPis
                If table.Columns.Contains(pi.Name) Then
                    If Not row(pi.Name) Is Nothing Then
                        pi.SetValue(entity, row(pi.Name), Nothing)
                    End If
                End If
            Next
            list.Add(entity)
        Next
        Return list
    End Function
    ''' <summary>
    ''' Opening a column filter switches the combination back to And, reversing the Or set when the
    ''' search box gets focus.
    ''' </summary>
    Private Sub C1DataGrid_FilterOpened(sender As Object, e As DataGridColumnValueEventArgs(Of IDataGridFilter)) Handles C1DataGrid.FilterOpened
        C1DataGrid.FiltersCombination = DataGridFilterCombination.And
    End Sub
    ''' <summary>
    ''' Enter checks the selected row and runs the same path as OK; it is marked handled so the grid
    ''' does not move to the next row. Up and Down commit the row, move the selection, put the
    ''' current cell in column 0 (the check box) and begin editing, so Space toggles it at once.
    ''' Left returns to the search box.
    ''' </summary>
    Private Sub C1DataGrid_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles C1DataGrid.KeyDown
        If e.Key = Key.Enter Then
            If C1DataGrid.Rows.Count > 0 Then
                If Not C1DataGrid.SelectedItem Is Nothing Then
                    C1DataGrid.SelectedItem.Item(XZ) = True
                    OKButton_Click(C1MessageBoxButton.OK, New RoutedEventArgs)
                End If
            End If
            e.Handled = True
            Return
        End If
        If e.Key = Key.Down Then
            If C1DataGrid.SelectedIndex + 1 < C1DataGrid.Rows.Count Then
                C1DataGrid.EndEditRow(True)
                C1DataGrid.SelectedIndex = C1DataGrid.SelectedIndex + 1
                C1DataGrid.CurrentCell = C1DataGrid.GetCell(C1DataGrid.SelectedIndex, 0)
                C1DataGrid.BeginEdit()
                C1DataGrid.ScrollIntoView()
            End If
            Return
        End If
        If e.Key = Key.Up Then
            If C1DataGrid.SelectedIndex - 1 >= 0 Then
                C1DataGrid.EndEditRow(True)
                C1DataGrid.SelectedIndex = C1DataGrid.SelectedIndex - 1
                C1DataGrid.CurrentCell = C1DataGrid.GetCell(C1DataGrid.SelectedIndex, 0)
                C1DataGrid.BeginEdit()
                C1DataGrid.ScrollIntoView()
            End If
            Return
        End If
        If e.Key = Key.Left Then
            T_Find.Focus()
            T_Find.SelectAll()
        End If
    End Sub
    Private Sub C1DataGrid_LoadedCellPresenter(sender As Object, e As DataGridCellEventArgs) Handles C1DataGrid.LoadedCellPresenter

    End Sub
    ''' <summary>
    ''' Row headers show a 1-based row number, centred, built each time a header presenter loads.
    ''' </summary>
    Private Sub C1DataGrid_LoadedRowHeaderPresenter(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles C1DataGrid.LoadedRowHeaderPresenter
        Dim TB As New TextBlock
        TB.Text = (e.Row.Index + 1).ToString
        TB.VerticalAlignment = VerticalAlignment.Center
        TB.HorizontalAlignment = HorizontalAlignment.Center
        e.Row.HeaderPresenter.Content = TB
    End Sub
    ''' <summary>
    ''' Each row presenter gets a double-click handler; in single mode it clears every check, marks
    ''' the selected row and runs EnterList.
    ''' </summary>
    Private Sub C1DataGrid_LoadedRowPresenter(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles C1DataGrid.LoadedRowPresenter
        AddHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf Presenter_MouseLeftButtonDown
    End Sub
    Private Sub Presenter_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            If Not C1DataGrid.SelectedItem Is Nothing Then
                If IFD = False Then
                    For I As Integer = 1 To DD.Rows.Count
                        DD.Rows(I - 1).Item(XZ) = False
                    Next
                End If
                C1DataGrid.SelectedItem.Item(XZ) = True
                e.Handled = True
                EnterList()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Tag "0" shows all rows, "1" rows whose VT1 value equals the clicked header, and "2" rows
    ''' matching both the parent header on VT1 and the clicked header on VT2; the count text is
    ''' refreshed afterwards.
    ''' </summary>
    Private Sub VIEWTYPE_ItemClick(sender As Object, e As SourcedEventArgs) Handles VIEWTYPE.ItemClick
        If Not VIEWTYPE.SelectedItem Is Nothing Then
            If VIEWTYPE.SelectedItem.Tag = "0" Then
                C1DataGrid.ItemsSource = DD.Rows
            ElseIf VIEWTYPE.SelectedItem.Tag = "1" Then
                Dim r = DD.Rows.Where(Function(Row) Row(VT1) = VIEWTYPE.SelectedItem.Header)
                C1DataGrid.ItemsSource = r
            ElseIf VIEWTYPE.SelectedItem.Tag = "2" Then
                Dim r = DD.Rows.Where(Function(Row) Row(VT1) = VIEWTYPE.SelectedItem.ParentItem.Header And Row(VT2) = VIEWTYPE.SelectedItem.Header)
                C1DataGrid.ItemsSource = r
            End If
            T_Count.Text = Application.Current.Resources("P_Report055") & C1DataGrid.Rows.Count.ToString & Application.Current.Resources("P_Report030")
        End If
    End Sub
    ''' <summary>
    ''' For a column whose type name matches this text, the header shows the sum of the selected
    ''' rows. Index + 1 maps a grid column to its DD column because the grid skips ROWINDEX: grid
    ''' column 1 is DD column 2, the first field.
    ''' </summary>
    Private Sub C1DataGrid_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs) Handles C1DataGrid.SelectionChanged
        If C1DataGrid.CurrentColumn.GetType.ToString = "C1.Silverlight.DataGrid.DataGridNumericColumn" Then
            W.Header = Application.Current.Resources("C_List007") & "(" & Application.Current.Resources("C_List008") & C1DataGrid.SelectedItems.Sum(Function(Row) Row(C1DataGrid.CurrentColumn.Index + 1)).ToString & ")"
        Else
            W.Header = Application.Current.Resources("C_List007")
        End If
    End Sub
    ''' <summary>
    ''' Prepares the loaded control for another use without querying again: checks of the last
    ''' choices are cleared, CS emptied, the grid rebound and the sheet selection read again. Unlike
    ''' GetListData, SR is not moved into FT here. Nothing happens before the first successful load.
    ''' </summary>
    Public Sub LoadListData()
        If Not DD Is Nothing Then
            For I As Integer = 1 To CS.Count
                DD.Rows(CS(I)).Item(XZ) = False
            Next
            CS.Clear()
            C1DataGrid.ItemsSource = DD.Rows
            EW.GetLock()
            SR = EW.RangeSelection.Row
            SV = EW.RangeSelection.Cells(0, 0).Text
            T_Input.Text = SV
            T_Find.Text = ""
            EW.ReleaseLock()
            If VIEWTYPE.Visibility = Visibility.Visible Then
                ' VIEWTYPE_ItemClick reads only VIEWTYPE.SelectedItem, so passing Nothing and
                ' empty arguments reapplies the current tree filter.
                VIEWTYPE_ItemClick(Nothing, New SourcedEventArgs())
            End If
            Refresh.Visibility = Visibility.Visible
            T_Find.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Only closes the window; the button's Tag was set in GetListData from FORMULANAME.
    ''' </summary>
    Private Sub Add_Click(sender As Object, e As RoutedEventArgs) Handles Add.Click
        W.Close()
    End Sub
End Class
