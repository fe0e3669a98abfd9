' Edits the table and field definitions of one template, whose RID is taken from W.Tag, and writes
' them back to the database and to the defined names of workbook EW. On load, the rows of
' SYS_VIEW_TABLE and SYS_VIEW_TABLEFIELD become dataset tables "T" and "F", and an empty "D" is
' added; sheet names and addresses are then filled in from EW's named ranges. Selecting a table
' moves its field rows from "F" into "D", which GridField shows, so most edits touch "T" or "D"
' only. Deleting a table or a field only records its ids in TL1/TL2 or FL1/FL2/FL3. Save validates
' every row and then runs three transactions in a fixed order: field deletions, table deletions,
' then a rebuild of each remaining table.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear
Imports System.Text.RegularExpressions
''' <summary>
''' The caller must set W and EW before Loaded fires, because the load queries read W.Tag and the
''' address lookup reads EW's names.
''' </summary>
Public Class ChildManage
    ''' <summary>
    ''' Host window of this content: its Tag supplies the RID for every query, its Opacity follows
    ''' B_Opacity presses, and it is closed when saving ends.
    ''' </summary>
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' EW is the workbook whose defined names locate tables and fields; every access to it in this
    ''' class is wrapped in WorkbookSet.GetLock/ReleaseLock.
    ''' </summary>
    Public EW, EWB As SpreadsheetGear.IWorkbook '定义二个工作区
    ''' <summary>
    ''' Holds "T" (tables), "F" (fields not currently shown) and "D" (fields of the selected table);
    ''' a non-zero table count also tells the Loaded handler that loading already ran.
    ''' </summary>
    Dim Ds As DataSet = New DataSet() '定义数据集
    ''' <summary>
    ''' Parallel Collections filled by DeleteTableEvent: item i of TL1 and item i of TL2 belong to
    ''' the same deleted table. They are 1-based, so they are read with For I = 1 To Count in
    ''' SaveEvent.
    ''' </summary>
    Private TL1, TL2 As New Collection '表ID，表名
    '定义字段ID，字段名，表名
    Private FL1, FL2, FL3 As New Collection
    ''' <summary>
    ''' First two columns of GridField. GridField has two header rows, so throughout this class a
    ''' grid row index is two more than the matching row index in "D".
    ''' </summary>
    Dim _headerRowColumns As C1.WPF.DataGrid.DataGridColumn() '列头
    ''' <summary>
    ''' First two top rows of GridField; they are the header rows that produce the +2/-2 offsets
    ''' between the grid and "D".
    ''' </summary>
    Dim _headerColumnRows As C1.WPF.DataGrid.DataGridRow() '行头
    ''' <summary>
    ''' Set only by DelField; B_Close_Click asks whether to save only when this is True.
    ''' </summary>
    Dim IsEdit As Boolean
    ''' <summary>
    ''' Set once Save begins to change the database and the workbook names.
    ''' </summary>
    Public Stored As Boolean
    ''' <summary>
    ''' Runs InitializeComponent first, because GridField and its columns and top rows come from the
    ''' XAML.
    ''' </summary>
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        _headerRowColumns = GridField.Columns.Take(2).ToArray()
        _headerColumnRows = GridField.TopRows.Take(2).ToArray()
    End Sub

    '加载窗体
    Private Sub DesignManage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can be raised more than once; since ViewTableField adds "T", "F" and "D" to Ds,
        ' this check keeps loading to a single run.
        If Ds.Tables.Count <> 0 Then
            Exit Sub
        End If
        '绑定鼠标事件
        B_Opacity.AddHandler(MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf B_Opacity_MouseLeftButtonDown), True)
        B_Opacity.AddHandler(MouseLeftButtonUpEvent, New MouseButtonEventHandler(AddressOf B_Opacity_MouseLeftButtonUp), True)
        ' VerID 1, 2 and 4 hide the dictionary and duplicate-check buttons and field columns
        ' 18–20; VerID 3 shows the buttons and table column 9; any other value leaves the XAML
        ' defaults.
        If VerID = 1 Or VerID = 2 Or VerID = 4 Then
            B_Dictionary.Visibility = Visibility.Collapsed
            B_Repeat.Visibility = Visibility.Collapsed
            GridField.Columns(18).Visibility = Visibility.Collapsed
            GridField.Columns(19).Visibility = Visibility.Collapsed
            GridField.Columns(20).Visibility = Visibility.Collapsed
        ElseIf VerID = 3 Then
            B_Dictionary.Visibility = Visibility.Visible
            B_Repeat.Visibility = Visibility.Visible
            GridTable.Columns(9).Visibility = Visibility.Visible
        End If
        ' The workbook address lookup runs only when both queries succeeded, since it reads both
        ' "T" and "F".
        If ViewTableField() = True Then
            '获得表和字段所在的ESHEET和地址（区域）
            TableFieldAddress()
        End If
    End Sub
    '获得表和字段的信息
    Private Function ViewTableField() As Boolean
        Try
            ClearCmdB()
            ' The RID is quoted by doubling single quotes, so a Tag of ab'c is sent as 'ab''c';
            ' ORDER BY SEQ sets the initial grid order.
            CmdB.CommandText = "SELECT * FROM SYS_VIEW_TABLE WHERE RID='" + Replace(W.Tag, "'", "''") + "' ORDER BY SEQ"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim RET1 As DbCommandExecuteResult = CmdB.Execute()
            GridTable.ItemsSource = Nothing
            If RET1.ErrMsg = "" Then
                ' The reader result is named "T" before it is added, because every other method
                ' looks the table up by that name.
                RET1.ReaderResult.TableName = "T"
                Ds.Tables.Add(RET1.ReaderResult)
                GridTable.ItemsSource = Ds.Tables("T").Rows.ToList()
            Else
                C1MessageBox.Show(RET1.ErrMsg, MsgT3 + "E4048", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If
            RET1.ReaderResult = Nothing
            RET1 = Nothing
            GC.Collect()
            ClearCmdB()
            ' Same RID filter as the table query, so "F" holds the fields of every table of this
            ' template, not only the selected one.
            CmdB.CommandText = "SELECT * FROM SYS_VIEW_TABLEFIELD WHERE RID='" + Replace(W.Tag, "'", "''") + "' ORDER BY SEQ"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim RET2 As DbCommandExecuteResult = CmdB.Execute()
            GridField.ItemsSource = Nothing
            If RET2.ErrMsg = "" Then
                RET2.ReaderResult.TableName = "F"
                Ds.Tables.Add(RET2.ReaderResult)
                ' "D" starts with no columns; ViewField copies the column definitions from "F" the
                ' first time it runs.
                Ds.Tables.Add((New DataTable("D")))
            Else
                C1MessageBox.Show(RET2.ErrMsg, MsgT3 + "E4049", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If
            RET2.ReaderResult = Nothing
            RET2 = Nothing
            GC.Collect()
            Return True
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E4047", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    '查看字段信息
    Private Sub ViewField(ByVal TID As String)
        Dim Cnt As Integer
        ' The column schema is copied only once; after that "D" already matches "F".
        If Ds.Tables("D").Columns.Count = 0 Then
            For I = 1 To Ds.Tables("F").Columns.Count
                Ds.Tables("D").Columns.Add(Ds.Tables("F").Columns(I - 1))
            Next
        End If
        Cnt = Ds.Tables("D").Rows.Count
        ' Walks "D" from its last row to its first, inserting each at index 0, so the rows keep
        ' their relative order at the top of "F".
        For I = 1 To Cnt
            Ds.Tables("F").Rows.Insert(0, Ds.Tables("D").Rows(Cnt - I))
        Next
        Ds.Tables("D").Rows.Clear()
        GridField.ItemsSource = Nothing
        Cnt = Ds.Tables("F").Rows.Count
        ' Scans "F" from the end so that RemoveAt never shifts a row that has not been visited
        ' yet; inserting each match at index 0 of "D" keeps the original order.
        For I = 1 To Cnt
            If Ds.Tables("F").Rows(Cnt - I)("TID") = TID Then
                Ds.Tables("D").Rows.Insert(0, Ds.Tables("F").Rows(Cnt - I))
                Ds.Tables("F").Rows.RemoveAt(Cnt - I)
            End If
        Next
        ' Rebinding after setting Nothing makes the grid show the new contents of "D".
        GridField.ItemsSource = Ds.Tables("D").Rows.ToList()
    End Sub
    '获得表和字段详细所在的ESHEET和地址
    Private Sub TableFieldAddress()
        On Error Resume Next
        Dim TableName, FieldName As String
        For I = 1 To Ds.Tables("T").Rows.Count
            '主表在构造界面重装信息时获得
            If Ds.Tables("T").Rows(I - 1).Item("TABLETYPE") = "明细表" Then
                TableName = Ds.Tables("T").Rows(I - 1).Item("TABLENAME")
                EW.WorkbookSet.GetLock()
                ' The name is resolved through the active sheet, and the range's own Worksheet
                ' gives the sheet it actually lies on, which may be a different sheet.
                Ds.Tables("T").Rows(I - 1).Item("TABLESHEET") = EW.ActiveWorksheet.Range(TableName).Worksheet.Name
                Ds.Tables("T").Rows(I - 1).Item("AREAADDRESS") = EW.ActiveWorksheet.Range(TableName).Address
                EW.WorkbookSet.ReleaseLock()
            End If
        Next
        For I = 1 To Ds.Tables("F").Rows.Count
            FieldName = Ds.Tables("F").Rows(I - 1)("FIELDNAME")
            EW.WorkbookSet.GetLock()
            Ds.Tables("F").Rows(I - 1).Item("FIELDSHEET") = EW.ActiveWorksheet.Range(FieldName).Worksheet.Name
            Ds.Tables("F").Rows(I - 1).Item("FIELDADDRESS") = EW.ActiveWorksheet.Range(FieldName).Address
            EW.WorkbookSet.ReleaseLock()
        Next
    End Sub
    '上移表
    Private Sub B_UpTable_Click(sender As Object, e As RoutedEventArgs) Handles B_UpTable.Click
        If GridTable.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要上移的行！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' GridTable has no header rows, so its SelectedIndex is used directly as the row index in
        ' "T".
        If GridTable.SelectedIndex = 0 Then
            C1MessageBox.Show("已经是第一行，不能上移！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim TempRow As DataRow
        Dim RID As Integer = GridTable.SelectedIndex
        TempRow = Ds.Tables("T").Rows(RID)
        Ds.Tables("T").Rows.RemoveAt(RID)
        ' Example: with RID=2, the row is removed and reinserted at index 1, and the selection
        ' follows it to index 1.
        Ds.Tables("T").Rows.Insert(RID - 1, TempRow)
        GridTable.ItemsSource = Nothing
        GridTable.ItemsSource = Ds.Tables("T").Rows
        GridTable.SelectedIndex = RID - 1
        TableSEQ()
    End Sub
    '下移表
    Private Sub B_DownTable_Click(sender As Object, e As RoutedEventArgs) Handles B_DownTable.Click
        If GridTable.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要下移的行！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The last row of "T" has index Count-1, so it cannot move down.
        If GridTable.SelectedIndex = Ds.Tables("T").Rows.Count - 1 Then
            C1MessageBox.Show("已经是最后一行，不能下移！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim TempRow As DataRow
        Dim RID As Integer = GridTable.SelectedIndex
        TempRow = Ds.Tables("T").Rows(RID)
        Ds.Tables("T").Rows.RemoveAt(RID)
        Ds.Tables("T").Rows.Insert(RID + 1, TempRow)
        GridTable.ItemsSource = Nothing
        GridTable.ItemsSource = Ds.Tables("T").Rows
        GridTable.SelectedIndex = RID + 1
        TableSEQ()
    End Sub

    '重新自动识别合并区域
    Private Sub B_Spot_Click(sender As Object, e As RoutedEventArgs) Handles B_Spot.Click
        Try
            C1MessageBox.Show("是否真的要重新自动识别明细表前后的合并区域？", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, AddressOf SpotEvent)
        Catch ex As Exception
            ' If showing the dialog throws while the workbook lock is held, the lock is released
            ' so later GetLock calls are not blocked.
            If EW.WorkbookSet.HasLock Then EW.WorkbookSet.ReleaseLock()
        End Try
    End Sub
    '重新自动识别事件
    Private Sub SpotEvent(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            Dim AddressStr As String
            ' The workbook lock is held for the whole scan of every non-主表 table and released only
            ' after the loop, or when the scan throws (a missing sheet or named range).
            EW.WorkbookSet.GetLock()
            Try
            For I = 1 To Ds.Tables("T").Rows.Count
                If Ds.Tables("T").Rows(I - 1).Item("TABLETYPE") <> "主表" Then
                    '获取明细表、交叉表的名称、区域、名称、字段地址
                    Dim TableName As String = Ds.Tables("T").Rows(I - 1).Item("TABLENAME")
                    Dim Sn As String = Ds.Tables("T").Rows(I - 1).Item("TABLESHEET")
                    ' TABLESHEET must name an existing worksheet; otherwise the scan throws and
                    ' the Finally block releases the lock.
                    Dim CurrentSheet = EW.Worksheets(Sn)
                    Dim UR = CurrentSheet.UsedRange.Address
                    AddressStr = ""
                    ' Every cell of a merged area reports the same MergeArea, so the IndexOf test
                    ' keeps each area once in AddressStr.
                    For Each Cell As IRange In CurrentSheet.Range(UR)
                        If Cell.MergeCells Then
                            If AddressStr.IndexOf(Cell.MergeArea.Address) = -1 Then
                                ' R1..R2 are the table's rows and R3..R5 are the merged area's
                                ' rows, all computed from Row plus count minus one.
                                Dim Rc As Integer = CurrentSheet.Range(TableName).RowCount
                                Dim R1 As Integer = CurrentSheet.Range(TableName).Row
                                Dim R2 As Integer = CurrentSheet.Range(TableName).Row + Rc - 1
                                Dim R3 As Integer = Cell.MergeArea.Row
                                Dim R4 As Integer = Cell.MergeArea.RowCount
                                Dim R5 As Integer = Cell.MergeArea.Row + R4 - 1
                                ' Keeps an area when the table's first row lies inside it, or when
                                ' it starts below the table's first row but no lower than its last
                                ' row, and it spans more than one row. Example: table rows 5–10: a
                                ' merge over rows 9–12 or 3–6 is kept, a merge over rows 11–12 is
                                ' not.
                                If ((R1 >= R3) And (R1 <= R5) Or ((R1 < R3) And (R2 >= R3))) And R4 > 1 Then
                                    AddressStr = AddressStr + Cell.MergeArea.Address + ","
                                End If
                            End If
                        End If
                    Next
                    If AddressStr <> "" Then
                        ' Drops the trailing comma that every appended address carries.
                        AddressStr = Left(AddressStr, AddressStr.Length - 1)
                        ' Without "|", MERGEAREA is replaced entirely. With "|", only the first
                        ' part changes: an old value "X|Y" and new areas "A1:B3" give "A1:B3|Y".
                        ' If no area was found, MERGEAREA is left as it was.
                        If Ds.Tables("T").Rows(I - 1).Item("MERGEAREA").ToString.IndexOf("|") = -1 Then
                            Ds.Tables("T").Rows(I - 1).Item("MERGEAREA") = AddressStr
                        Else
                            Dim MergeStr() As String = Split(Ds.Tables("T").Rows(I - 1).Item("MERGEAREA"), "|")
                            Ds.Tables("T").Rows(I - 1).Item("MERGEAREA") = AddressStr + "|" + MergeStr(1)
                        End If


                    End If
                End If
            Next
            Finally
                EW.WorkbookSet.ReleaseLock()
            End Try
            C1MessageBox.Show("识别明细表合并区域完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        End If
    End Sub
    ''' <summary>
    ''' Renumbers SEQ to 10, 20, 30… in the current row order of "T", leaving gaps of ten between
    ''' values.
    ''' </summary>
    Private Sub TableSEQ()
        '表顺序号排序
        For I = 1 To Ds.Tables("T").Rows.Count
            Ds.Tables("T").Rows(I - 1).Item("SEQ") = I * 10
        Next
    End Sub
    '上移字段
    Private Sub B_UpField_Click(sender As Object, e As RoutedEventArgs) Handles B_UpField.Click
        If GridField.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要上移的行！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' SelectedIndex 2 is the first data row, below the two header rows.
        If GridField.SelectedIndex - 2 = 0 Then
            C1MessageBox.Show("已经是第一行，不能上移！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim TempRow As DataRow
        Dim RID As Integer = GridField.SelectedIndex - 2
        TempRow = Ds.Tables("D").Rows(RID)
        Ds.Tables("D").Rows.RemoveAt(RID)
        Ds.Tables("D").Rows.Insert(RID - 1, TempRow)
        GridField.ItemsSource = Nothing
        GridField.ItemsSource = Ds.Tables("D").Rows
        GridField.SelectedIndex = RID + 2 - 1
        FieldSEQ()
    End Sub

    ''' <summary>
    ''' Mirror of B_UpField_Click: moves the selected field one place down within "D" and renumbers
    ''' SEQ.
    ''' </summary>
    Private Sub B_DownField_Click(sender As Object, e As RoutedEventArgs) Handles B_DownField.Click
        If GridField.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要下移的行！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The last field sits at grid index Count+1 because of the two header rows.
        If GridField.SelectedIndex = Ds.Tables("D").Rows.Count + 2 - 1 Then
            C1MessageBox.Show("已经是最后一行，不能下移！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim TempRow As DataRow
        Dim RID As Integer = GridField.SelectedIndex - 2
        TempRow = Ds.Tables("D").Rows(RID)
        Ds.Tables("D").Rows.RemoveAt(RID)
        Ds.Tables("D").Rows.Insert(RID + 1, TempRow)
        GridField.ItemsSource = Nothing
        GridField.ItemsSource = Ds.Tables("D").Rows
        GridField.SelectedIndex = RID + 2 + 1
        FieldSEQ()
    End Sub
    ''' <summary>
    ''' Renumbers SEQ to 10, 20, 30… over the fields of the shown table only; rows parked in "F"
    ''' keep their values.
    ''' </summary>
    Private Sub FieldSEQ()
        '字段顺序号排序
        For I = 1 To Ds.Tables("D").Rows.Count
            Ds.Tables("D").Rows(I - 1).Item("SEQ") = I * 10
        Next
    End Sub
    ''' <summary>
    ''' While the left button is held on B_Opacity, W is almost fully transparent (0.01); releasing
    ''' the button restores 1. The handlers are attached in the Loaded handler.
    ''' </summary>
    Private Sub B_Opacity_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        W.Opacity = 0.01
    End Sub
    Private Sub B_Opacity_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        W.Opacity = 1
    End Sub
    '打开数据字典窗体
    Private Sub B_Dictionary_Click(sender As Object, e As RoutedEventArgs) Handles B_Dictionary.Click
        Dim FW As New C1.WPF.C1Window()
        Dim D As New Dictionary
        FW.Style = Application.Current.Resources("C1WindowStyle")
        FW.Content = D
        FW.CenterOnScreen()
        FW.IsActive = False
        FW.IsResizable = False '是否可以调整大小
        FW.ShowMaximizeButton = False '是否显示最大化按钮
        FW.ShowMinimizeButton = False '是否显示最小化按钮
        FW.Header = "数据字典"
        FW.HeaderFontSize = 14
        FW.ShowModal()
    End Sub
    '查找重复记录
    Private Sub B_Repeat_Click(sender As Object, e As RoutedEventArgs) Handles B_Repeat.Click
        If GridField.SelectedItem Is Nothing Then
            C1MessageBox.Show("请选择需要查找重复记录的字段！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim FW As New C1.WPF.C1Window()
        Dim D As New Dictionary
        Dim Str1, Str2 As String
        Str1 = ""
        Str2 = ""
        FW.Style = Application.Current.Resources("C1WindowStyle")
        SQL = "SELECT "
        ' Str1 collects "name AS alias" items for the select list and Str2 the bare names for
        ' GROUP BY; only non-last items get a trailing comma.
        For I = 1 To GridField.SelectedItems.Count
            If I = GridField.SelectedItems.Count Then
                Str2 = Str2 + GridField.SelectedItems(I - 1).Item("FIELDNAME")
                Str1 = Str1 + GridField.SelectedItems(I - 1).Item("FIELDNAME") + " AS " + GridField.SelectedItems(I - 1).Item("FIELDALIAS")
            Else
                Str2 = Str2 + GridField.SelectedItems(I - 1).Item("FIELDNAME") + ","
                Str1 = Str1 + GridField.SelectedItems(I - 1).Item("FIELDNAME") + " AS " + GridField.SelectedItems(I - 1).Item("FIELDALIAS") + ","
            End If
        Next
        ' Uses GridTable.SelectedItem for the table name, so a table must be selected as well as
        ' the fields.
        SQL = SQL + Str1 + ",COUNT(*) AS 重复个数 FROM " + GridTable.SelectedItem.Item("TABLENAME") + " GROUP BY " + Str2 + " HAVING COUNT(*)>1"
        D.T_SQL.Text = SQL
        FW.Content = D
        FW.CenterOnScreen()
        FW.IsActive = False
        FW.IsResizable = False '是否可以调整大小
        FW.ShowMaximizeButton = False '是否显示最大化按钮
        FW.ShowMinimizeButton = False '是否显示最小化按钮
        FW.Header = "数据字典"
        FW.HeaderFontSize = 14
        FW.ShowModal()
    End Sub
    ''' <summary>
    ''' Saves at once with no confirmation, by passing Yes to SaveEvent.
    ''' </summary>
    Private Sub B_Save_Click(sender As Object, e As RoutedEventArgs) Handles B_Save.Click
        SaveEvent(MessageBoxResult.Yes)
    End Sub
    ''' <summary>
    ''' With Yes, validates every table and field and then saves in three transactions; any other
    ''' result only closes W, so Cancel from the close prompt also closes. A validation failure or a
    ''' transaction error exits without closing. A thrown exception shows a message, releases the
    ''' lock and still closes W.
    ''' </summary>
    Private Sub SaveEvent(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            '主要检查：1.重名 2.顺序号整数 3.前后返回都有 4.格式正确 
            Dim IsT As Boolean = False
            Dim Str As String = ""
            Dim TETs As System.Collections.Generic.IEnumerable(Of System.Data.Wpf.Sqlite.DataRow)
            Dim RET1 As DbCommandExecuteResult
            Dim NewT As String = ""
            Dim Ama As TransactionItem
            Dim RFC As Integer '表类型
            Try
                ' Table checks: the alias must not be blank or only spaces and must not repeat;
                ' SEQ and FROZENCOLUMN must be numeric; detail tables need a sheet and an address.
                For I = 1 To Ds.Tables("T").Rows.Count
                    If Ds.Tables("T").Rows(I - 1).Item("TABLEALIAS") = "" Or Replace(Ds.Tables("T").Rows(I - 1).Item("TABLEALIAS"), " ", "") = "" Then
                        C1MessageBox.Show("表别名不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    ' Str is the quoted, quote-doubled list of aliases seen so far, for example
                    ' 'A','B'. A repeat is found by searching Str for 'alias' before the current
                    ' alias is appended. The same list later feeds the IN clause.
                    If Str.IndexOf("'" + Replace(Ds.Tables("T").Rows(I - 1).Item("TABLEALIAS"), "'", "''") + "'") >= 0 Then
                        C1MessageBox.Show("表别名不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If I = Ds.Tables("T").Rows.Count Then
                        Str = Str + "'" + Replace(Ds.Tables("T").Rows(I - 1).Item("TABLEALIAS"), "'", "''") + "'"
                    Else
                        Str = Str + "'" + Replace(Ds.Tables("T").Rows(I - 1).Item("TABLEALIAS"), "'", "''") + "',"
                    End If
                    If Not IsNumeric(Ds.Tables("T").Rows(I - 1).Item("SEQ")) Then
                        C1MessageBox.Show("表顺序号必须是整数，请修改！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If Not IsNumeric(Ds.Tables("T").Rows(I - 1).Item("FROZENCOLUMN")) Then
                        C1MessageBox.Show("冻结列数必须是整数，请修改！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If Ds.Tables("T").Rows(I - 1).Item("TABLETYPE") = "明细表" Then
                        If Ds.Tables("T").Rows(I - 1).Item("TABLESHEET") = "" Then
                            C1MessageBox.Show("明细表工作表不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                        If Ds.Tables("T").Rows(I - 1).Item("AREAADDRESS") = "" Then
                            C1MessageBox.Show("明细表地址不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                    End If
                Next
                '判断表别名是否重名，此时考虑模板已经启用的情况下
                ClearCmdB()
                ' Looks for the same aliases in the tables of other templates (RID differs),
                ' joining SYS_TEMPLATE to name the template; only the first clash found is
                ' reported.
                CmdB.CommandText = "SELECT T1.TABLEALIAS,T2.TEMPLATENAME FROM SYS_TEMPLATE AS T2 INNER JOIN SYS_TABLE AS T1 ON T2.RID = T1.RID WHERE T1.TABLEALIAS IN(" + Str + ") AND T1.RID<>'" + Replace(W.Tag, "'", "''") + "'"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                RET1 = CmdB.Execute()
                If RET1.ErrMsg = "" Then
                    If RET1.ReaderResult.Rows.Count > 0 Then
                        C1MessageBox.Show("表别名已经与[" + RET1.ReaderResult.Rows(0).Item(1) + "].[" + RET1.ReaderResult.Rows(0).Item(0) + "]重名，不能保存！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        RET1.ReaderResult = Nothing
                        RET1 = Nothing
                        Exit Sub
                    End If
                    RET1.ReaderResult = Nothing
                    RET1 = Nothing
                    GC.Collect()
                Else
                    C1MessageBox.Show(RET1.ErrMsg, MsgT3 + "E4064", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    Exit Sub
                End If


                '将删除的字段转移到临时集合
                Dim DelF As Integer = Ds.Tables("D").Rows.Count
                For I = 1 To DelF
                    Ds.Tables("F").Rows.Insert(0, Ds.Tables("D").Rows(DelF - I))
                Next
                Ds.Tables("D").Rows.Clear()
                GridField.ItemsSource = Nothing
                ' Field checks, in order: numeric SEQ, length and decimals; sheet and address
                ' present; alias present; alias not starting with a digit; keys required; length
                ' limits by type; not a reserved word; unique within its table; word characters
                ' only; not a system alias.
                For I = 1 To Ds.Tables("F").Rows.Count
                    '检查字段顺序号是否合法（整数）
                    If Not IsNumeric(Ds.Tables("F").Rows(I - 1).Item("SEQ")) Then
                        C1MessageBox.Show("字段顺序号必须是整数，请修改！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If Not IsNumeric(Ds.Tables("F").Rows(I - 1).Item("FIELDLENGTH")) Then
                        C1MessageBox.Show("字段长度必须是整数，请修改！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If Not IsNumeric(Ds.Tables("F").Rows(I - 1).Item("FIELDDECIMAL")) Then
                        C1MessageBox.Show("小数位数必须是整数，请修改！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    '确保字段有所在的Sheet和地址
                    If Ds.Tables("F").Rows(I - 1).Item("FIELDSHEET") = "" Then
                        C1MessageBox.Show("字段工作表不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If Ds.Tables("F").Rows(I - 1).Item("FIELDADDRESS") = "" Then
                        C1MessageBox.Show("字段地址不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    '别名必须有
                    If Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS") = "" Or Replace(Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS"), " ", "") = "" Then
                        C1MessageBox.Show("别名不能为空！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    ' Only the first character is tested, so for example "1号" is refused while
                    ' "号1" passes.
                    If IsNumeric(Left(Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS"), 1)) Then
                        C1MessageBox.Show("别名首位不能为数字！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    ' A key field must also be marked required, since it will become part of the
                    ' primary key clause built later.
                    If Ds.Tables("F").Rows(I - 1).Item("ISKEY") = True And Ds.Tables("F").Rows(I - 1).Item("ISREQUIRED") = False Then
                        C1MessageBox.Show("主键必须选择必填！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If Ds.Tables("F").Rows(I - 1).Item("FIELDLENGTH") <= 0 Then
                        C1MessageBox.Show("字段长度必须大于0！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    ' Date fields pass with any length from 20 to 25 inclusive; DataTypeSelected
                    ' sets 25 by default.
                    If Ds.Tables("F").Rows(I - 1).Item("DATATYPE") = "日期型" And (Ds.Tables("F").Rows(I - 1).Item("FIELDLENGTH") < 20 Or Ds.Tables("F").Rows(I - 1).Item("FIELDLENGTH") > 25) Then
                        C1MessageBox.Show("日期型字段长度必须为25！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If Ds.Tables("F").Rows(I - 1).Item("DATATYPE") = "图片型" And Ds.Tables("F").Rows(I - 1).Item("FIELDLENGTH") <> 50 Then
                        C1MessageBox.Show("图片型字段长度必须为50！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    ' (integer OrElse decimal) And length>38: only the two numeric types are held
                    ' to 38 digits.
                    If (Ds.Tables("F").Rows(I - 1).Item("DATATYPE") = "整数型" OrElse Ds.Tables("F").Rows(I - 1).Item("DATATYPE") = "小数型") And Ds.Tables("F").Rows(I - 1).Item("FIELDLENGTH") > 38 Then
                        C1MessageBox.Show("数值型字段长度不能超过38位！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    ' GetAliasKeyword compares the upper-cased alias with the provider's
                    ' reserved-word list.
                    If GetAliasKeyword(Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS")) Then '数据库保留关键字
                        C1MessageBox.Show("保留关键字不能定义为字段别名！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    '别名不能重复
                    For I1 = 1 To Ds.Tables("F").Rows.Count
                        If I <> I1 And Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS") = Ds.Tables("F").Rows(I1 - 1).Item("FIELDALIAS") And Ds.Tables("F").Rows(I - 1).Item("TID") = Ds.Tables("F").Rows(I1 - 1).Item("TID") Then
                            IsT = True
                            Exit For
                        End If
                    Next

                    If IsT Then
                        C1MessageBox.Show("字段别名重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    '别名中不能包含符号
                    If System.Text.RegularExpressions.Regex.Match(Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS"), "^\w*$").Length = 0 Then
                        C1MessageBox.Show("别名中不能包含符号！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    ' These five aliases are refused for every field, whatever its table.
                    If Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS") = "填报人" Or Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS") = "填报日期" Or Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS") = "最后修改人" Or Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS") = "最后修改日期" Or Ds.Tables("F").Rows(I - 1).Item("FIELDALIAS") = "ID" Then
                        C1MessageBox.Show("字段别名不能使用【填报人、填报日期、最后修改日期、最后修改人、ID】！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                Next
                '=== 保存表 字段 begin ===
                '需要修改的表（修改表别名，顺序号，描述，是否隐藏，是否保存数据，自定义条件、自定义排序，是否主要数据表）
                '需要删除的表（包括该表下的字段）
                '需要新增的表
                '需要修改的字段（修改字段属性）
                '字段分为新增和删除
                '需要删除的字段
                '减少执行事务次数
                Stored = True
                ' The three transactions below run separately and in order, so if the second or
                ' third fails, the earlier ones have already been executed.
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.ExecuteType = DbExecuteType.Transaction
                ' First transaction: for each deleted field, delete its SYS_FIELD_EV rows and its
                ' SYS_FIELD row, then remove the column in the way VerID selects, then delete its
                ' workbook name. VerID 4 changes no table structure here.
                For I = 1 To FL1.Count
                    '删除的字段编码
                    Ama = New TransactionItem
                    Ama.CommandText = "DELETE FROM SYS_FIELD_EV WHERE FID=@FID"
                    Ama.CommandType = DbCommandType.Text
                    Ama.Parameters.AddWithValue("@FID", FL1.Item(I))
                    CmdB.Transaction.Add(Ama)
                    Ama = New TransactionItem
                    Ama.CommandText = "DELETE FROM SYS_FIELD WHERE FID=@FID"
                    Ama.CommandType = DbCommandType.Text
                    Ama.Parameters.AddWithValue("@FID", FL1.Item(I))
                    CmdB.Transaction.Add(Ama)
                    If VerID = 1 Then
                        '表结构修改在后台程序修改，使用语句：ALTER TABLE TableName DROP COLUNM COLUNM_NAME1 不可行，所以使用以下的方法
                        TETs = Ds.Tables("F").Rows.Where(Function(Row) Row.Item("TABLENAME") = FL3.Item(I))
                        For I1 = 1 To TETs.Count
                            If I1 = 1 Then
                                ' The table type is read from the first remaining field; 1 adds
                                ' the system columns listed below, any other value only ID and
                                ' SEQ. Example: type 1 with fields F_1,F_2 gives
                                ' ID,SEQ,CUID,…,REPORTEDIT,F_1,F_2.
                                RFC = TETs.ElementAtOrDefault(I1 - 1).Item("TABLETYPE")
                                SQL = TETs.ElementAtOrDefault(I1 - 1).Item("FIELDNAME")
                            Else
                                SQL = SQL + "," + TETs.ElementAtOrDefault(I1 - 1).Item("FIELDNAME")
                            End If
                        Next
                        If RFC = 1 Then
                            SQL = "ID,SEQ,CUID,CDID,CUNAME,CDATE,EUID,EUNAME,EDATE,WFID,REPORTLOCK,REPORTEDIT," + SQL
                        Else
                            SQL = "ID,SEQ," + SQL
                        End If
                        Ama = New TransactionItem
                        ' Copies the kept columns into TableName+"Temp"; after the rename pair
                        ' below, that copy carries the original name and the old table is kept
                        ' under an _old_ name.
                        Ama.CommandText = "CREATE TABLE " + FL3.Item(I) + "Temp AS SELECT " + SQL + " FROM " + FL3.Item(I) + " WHERE 1=1;"
                        Ama.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(Ama)

                        Ama = New TransactionItem
                        ' The old table is renamed, not dropped. The suffix is the current time to
                        ' the millisecond plus I ms, so TA becomes TA_old_ followed by 17 digits and
                        ' two deleted fields of one table give two names.
                        Ama.CommandText = "ALTER TABLE '" + FL3.Item(I) + "' RENAME TO '" + FL3.Item(I) + "_old_" + Format(Now().AddMilliseconds(I), "yyyyMMddHHmmssfff") + "'"
                        Ama.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(Ama)

                        Ama = New TransactionItem
                        ' Runs after the rename above has freed the original name.
                        Ama.CommandText = "ALTER TABLE '" + FL3.Item(I) + "Temp' RENAME TO '" + FL3.Item(I) + "'"
                        Ama.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(Ama)
                    ElseIf VerID = 2 Or VerID = 3 Then
                        ' VerID 2 and 3 remove the column directly with DROP COLUMN.
                        Ama = New TransactionItem
                        Ama.CommandText = "ALTER TABLE " + FL3.Item(I) + " DROP COLUMN " + FL2.Item(I)
                        Ama.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(Ama)
                    End If
                    '删除名被删除的字段名称
                    Try
                        EW.WorkbookSet.GetLock()
                        EW.Names(FL2.Item(I).ToString()).Delete()
                        EW.WorkbookSet.ReleaseLock()
                    Catch ex As Exception
                        If EW.WorkbookSet.HasLock Then EW.WorkbookSet.ReleaseLock()
                    End Try
                Next
                ' If the first transaction reports an error, the save stops before the table
                ' deletions.
                RET1 = CmdB.Execute()
                If RET1.ErrMsg <> "" Then
                    C1MessageBox.Show(RET1.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    Exit Sub
                End If

                '删除注册名表中的关于表的荣誉，表名号
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.ExecuteType = DbExecuteType.Transaction
                ' Second transaction, per deleted table: the SYS_FIELD_EV delete comes first
                ' because its subquery reads SYS_FIELD rows that the third statement removes. Then
                ' the SYS_TABLE and SYS_FIELD rows go, and the data table is dropped.
                For I = 1 To TL1.Count
                    Ama = New TransactionItem
                    Ama.CommandText = "DELETE FROM SYS_FIELD_EV WHERE FID IN(SELECT FID FROM SYS_FIELD WHERE TID=@TID)"
                    Ama.CommandType = DbCommandType.Text
                    Ama.Parameters.AddWithValue("@TID", TL1.Item(I))
                    CmdB.Transaction.Add(Ama)
                    Ama = New TransactionItem
                    Ama.CommandText = "DELETE FROM SYS_TABLE WHERE TID=@TID"
                    Ama.CommandType = DbCommandType.Text
                    Ama.Parameters.AddWithValue("@TID", TL1.Item(I))
                    CmdB.Transaction.Add(Ama)
                    Ama = New TransactionItem
                    Ama.CommandText = "DELETE FROM SYS_FIELD WHERE TID=@TID"
                    Ama.CommandType = DbCommandType.Text
                    Ama.Parameters.AddWithValue("@TID", TL1.Item(I))
                    CmdB.Transaction.Add(Ama)
                    Ama = New TransactionItem
                    Ama.CommandText = "DROP TABLE " + TL2.Item(I)
                    Ama.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(Ama)
                    '删除注册名
                    Try
                        EW.WorkbookSet.GetLock()
                        ' Deletes every "F_" name whose range intersects the deleted table's named
                        ' range; Intersect gives Nothing when they do not overlap, and names with
                        ' other prefixes are kept.
                        For Each Nm As IName In EW.Names
                            If Nm.RefersToRange.Intersect(EW.Names(TL2.Item(I).ToString()).RefersToRange) IsNot Nothing Then '交集
                                If Left(Nm.Name.ToString(), 2) = "F_" Then
                                    EW.Names(Nm.Name.ToString()).Delete()
                                End If
                            End If
                        Next
                        EW.WorkbookSet.ReleaseLock()
                        ' The table's own name is deleted only after the loop, because the loop
                        ' reads its RefersToRange for each comparison.
                        EW.WorkbookSet.GetLock()
                        EW.Names(TL2.Item(I).ToString()).Delete()
                        EW.WorkbookSet.ReleaseLock()
                    Catch ex As Exception
                        If EW.WorkbookSet.HasLock Then EW.WorkbookSet.ReleaseLock()
                    End Try
                Next
                RET1 = CmdB.Execute()
                If RET1.ErrMsg <> "" Then
                    C1MessageBox.Show(RET1.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    Exit Sub
                End If
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.ExecuteType = DbExecuteType.Transaction
                ' Third transaction, per remaining table: update SYS_TABLE, rename the data table
                ' to NewT, update each field's SYS_FIELD row, create the table anew from the field
                ' list, then copy the data from NewT.
                For I = 1 To Ds.Tables("T").Rows.Count
                    Dim TID As String = Ds.Tables("T").Rows(I - 1)("TID")
                    Dim TableName As String = Ds.Tables("T").Rows(I - 1)("TABLENAME")
                    Dim TableType As String = Ds.Tables("T").Rows(I - 1)("TABLETYPE")
                    ' For a detail table the workbook name is redefined from the grid values; for
                    ' example sheet Sheet1 and address $A$3:$F$10 give "=Sheet1!$A$3:$F$10". A
                    ' missing old name is ignored by the empty catch.
                    If Ds.Tables("T").Rows(I - 1).Item("TABLETYPE") = "明细表" Then
                        Dim TableSheet As String = Ds.Tables("T").Rows(I - 1)("TABLESHEET")
                        Dim AreaAddress As String = Ds.Tables("T").Rows(I - 1)("AREAADDRESS")
                        EW.WorkbookSet.GetLock()
                        Try
                            EW.Names(TableName).Delete()
                        Catch ex As Exception

                        End Try
                        EW.Names.Add(TableName, "=" + TableSheet + "!" + AreaAddress)
                        '明细表至少2行
                        If EW.ActiveWorksheet.Range(TableName).RowCount < 2 Then
                            EW.WorkbookSet.ReleaseLock()
                            C1MessageBox.Show("明细表不能少于两行，不能保存！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                        EW.WorkbookSet.ReleaseLock()
                    End If
                    '保存表
                    Ama = New TransactionItem
                    ' Each optional column below is sent as "" or False when the row holds
                    ' Nothing; text settings are trimmed.
                    Ama.Parameters.Clear()
                    Ama.CommandText = "UPDATE SYS_TABLE SET TABLEALIAS=@TABLEALIAS,TABLESHEET=@TABLESHEET,AREAADDRESS=@AREAADDRESS,SEQ=@SEQ,ISCONST=@ISCONST,NOTRC=@NOTRC," & _
                                        "CUSTOMWHERE=@CUSTOMWHERE,CUSTOMORDERBY=@CUSTOMORDERBY,CUSTOMTAG=@CUSTOMTAG,FROZENCOLUMN=@FROZENCOLUMN,MERGEAREA=@MERGEAREA,ISNOTSAVE=@ISNOTSAVE,ISHIDE=@ISHIDE,KEYTIPS=@KEYTIPS,ISSUM=@ISSUM,APPFROZENCOLUMN=@APPFROZENCOLUMN WHERE TID=@TID"
                    Ama.CommandType = DbCommandType.Text
                    Ama.Parameters.AddWithValue("@TABLEALIAS", Ds.Tables("T").Rows(I - 1)("TABLEALIAS"))

                    If Ds.Tables("T").Rows(I - 1)("TABLESHEET") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@TABLESHEET", Ds.Tables("T").Rows(I - 1)("TABLESHEET"))
                    Else
                        Ama.Parameters.AddWithValue("@TABLESHEET", "")
                    End If
                    If Ds.Tables("T").Rows(I - 1)("AREAADDRESS") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@AREAADDRESS", Ds.Tables("T").Rows(I - 1)("AREAADDRESS"))
                    Else
                        Ama.Parameters.AddWithValue("@AREAADDRESS", "")
                    End If
                    If Ds.Tables("T").Rows(I - 1)("CUSTOMWHERE") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@CUSTOMWHERE", Ds.Tables("T").Rows(I - 1)("CUSTOMWHERE").ToString.Trim)
                    Else
                        Ama.Parameters.AddWithValue("@CUSTOMWHERE", "")
                    End If
                    '自定义排序
                    If Ds.Tables("T").Rows(I - 1)("CUSTOMORDERBY") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@CUSTOMORDERBY", Ds.Tables("T").Rows(I - 1)("CUSTOMORDERBY").ToString.Trim)
                    Else
                        Ama.Parameters.AddWithValue("@CUSTOMORDERBY", "")
                    End If
                    '自定义标签
                    If Ds.Tables("T").Rows(I - 1)("CUSTOMTAG") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@CUSTOMTAG", Ds.Tables("T").Rows(I - 1)("CUSTOMTAG").ToString.Trim)
                    Else
                        Ama.Parameters.AddWithValue("@CUSTOMTAG", "")
                    End If
                    '合并区域
                    If Ds.Tables("T").Rows(I - 1)("MERGEAREA") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@MERGEAREA", Ds.Tables("T").Rows(I - 1)("MERGEAREA").ToString.Trim)
                    Else
                        Ama.Parameters.AddWithValue("@MERGEAREA", "")
                    End If
                    '隐藏列
                    If Ds.Tables("T").Rows(I - 1)("ISHIDE") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@ISHIDE", Ds.Tables("T").Rows(I - 1)("ISHIDE"))
                    Else
                        Ama.Parameters.AddWithValue("@ISHIDE", False)
                    End If
                    '不更新计算字段
                    If Ds.Tables("T").Rows(I - 1)("NOTRC") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@NOTRC", Ds.Tables("T").Rows(I - 1)("NOTRC"))
                    Else
                        Ama.Parameters.AddWithValue("@NOTRC", False)
                    End If
                    '快捷键
                    If Ds.Tables("T").Rows(I - 1)("KEYTIPS") IsNot Nothing Then
                        Ama.Parameters.AddWithValue("@KEYTIPS", Ds.Tables("T").Rows(I - 1)("KEYTIPS"))
                    Else
                        Ama.Parameters.AddWithValue("@KEYTIPS", "")
                    End If
                    '冻结列
                    Ama.Parameters.AddWithValue("@FROZENCOLUMN", Ds.Tables("T").Rows(I - 1)("FROZENCOLUMN"))
                    '不保存
                    Ama.Parameters.AddWithValue("@ISNOTSAVE", Ds.Tables("T").Rows(I - 1)("ISNOTSAVE"))
                    '常量表
                    Ama.Parameters.AddWithValue("@ISCONST", Ds.Tables("T").Rows(I - 1)("ISCONST"))
                    '合计行
                    Ama.Parameters.AddWithValue("@ISSUM", Ds.Tables("T").Rows(I - 1)("ISSUM"))
                    Ama.Parameters.AddWithValue("@APPFROZENCOLUMN", Ds.Tables("T").Rows(I - 1)("APPFROZENCOLUMN"))
                    '排序
                    Ama.Parameters.AddWithValue("@SEQ", Ds.Tables("T").Rows(I - 1)("SEQ"))
                    Ama.Parameters.AddWithValue("@TID", TID)
                    CmdB.Transaction.Add(Ama)
                    '更新表字段，删除的（前台已经删除，需要修改数据库） 新增 修改（不存在的先增加，存在的在修改）
                    '保存字段
                    '更新字段定义，已有的字段进行更新，不存在的则增加；删除公共字段在另一个事物中处理
                    Str = ""
                    ' Timestamp to the millisecond, so each table is renamed to its name plus
                    ' _old_ and 17 digits, and the old table is kept.
                    NewT = TableName + "_old_" + Format(Now(), "yyyyMMddHHmmssfff")
                    ' SQL becomes the CREATE TABLE text: the fixed leading columns for the table
                    ' type, then ",name type" for each field, closed after the field loop.
                    SQL = "CREATE TABLE '" + TableName + "' ("
                    ' "主表" takes the shared MainTableColumns text, "明细表" gets ID and SEQ, and
                    ' "交叉表" adds the F_X and F_Y grid coordinates.
                    If TableType = "主表" Then
                        SQL = SQL + MainTableColumns
                    ElseIf TableType = "明细表" Then
                        SQL = SQL + "ID VARCHAR(50),SEQ INT"
                    ElseIf TableType = "交叉表" Then
                        SQL = SQL + "ID VARCHAR(50), SEQ INT, F_X INT, F_Y INT"
                    End If
                    '修改表
                    Ama = New TransactionItem
                    ' The rename is queued before the CREATE added after the field loop, so the
                    ' new table can take the original name.
                    Ama.CommandText = "ALTER TABLE '" + TableName + "' RENAME TO '" + NewT + "'"
                    Ama.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(Ama)
                    ' After the move at the start of the save, "F" holds every field, so this
                    ' picks all fields of the table.
                    TETs = Ds.Tables("F").Rows.Where(Function(Row) Row.Item("TID") = TID)
                    For I1 = 1 To TETs.Count
                        Dim FieldName As String = TETs.ElementAtOrDefault(I1 - 1).Item("FIELDNAME")
                        Dim SheetName As String = TETs.ElementAtOrDefault(I1 - 1).Item("FIELDSHEET")
                        Dim AddressN As String = TETs.ElementAtOrDefault(I1 - 1).Item("FIELDADDRESS")
                        Dim DataType As String = TETs.ElementAtOrDefault(I1 - 1).Item("DATATYPE")
                        Dim IsKey As String = TETs.ElementAtOrDefault(I1 - 1).Item("ISKEY")
                        Dim SQL1 As String = ""
                        ' Each field name is deleted and then re-added from its sheet and address.
                        ' A missing sheet or an address that cannot be evaluated only shows a
                        ' warning and skips the re-add; the save goes on.
                        EW.WorkbookSet.GetLock()
                        Try
                            EW.Names(FieldName).Delete()
                        Catch ex As Exception

                        End Try

                        Dim IsError As Boolean = False
                        If EW.Sheets(SheetName) Is Nothing Then
                            C1MessageBox.Show("[" + FieldName + "]字段所在Sheet不存在！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            IsError = True
                        End If
                        If IsError = False Then
                            ' AREAS over the address is evaluated on that sheet; a Nothing result
                            ' is taken to mean that the address does not exist.
                            If EW.Worksheets(SheetName).EvaluateValue("AREAS(" + AddressN + ")") Is Nothing Then
                                C1MessageBox.Show("[" + FieldName + "]字段指定的地址不存在！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                IsError = True
                            End If
                        End If
                        If IsError = False Then
                            EW.Names.Add(FieldName, "=" + SheetName + "!" + AddressN)
                        End If
                        ' A date field whose cells still use the General format is given
                        ' yyyy-MM-dd, so the stored text displays as a date.
                        If DataType = "日期型" AndAlso EW.Worksheets(SheetName).Range(FieldName).NumberFormat = "General" Then
                            EW.Worksheets(SheetName).Range(FieldName).NumberFormat = "yyyy-MM-dd"
                        End If
                        If EW.WorkbookSet.HasLock Then EW.WorkbookSet.ReleaseLock()
                        ' Maps data types to column types: text and memo become TEXT(length),
                        ' integer becomes INTEGER(length,0), decimal becomes
                        ' INTEGER(length,decimals), date becomes TEXT, picture becomes BLOB,
                        ' attachments become TEXT(255). Example: a decimal field with length 18
                        ' and 2 decimals gives "F_x INTEGER(18,2)". Any other type leaves the type
                        ' empty.
                        If DataType = "文本型" Then
                            SQL1 = "TEXT(" + TETs.ElementAtOrDefault(I1 - 1).Item("FIELDLENGTH").ToString() + ")"
                        ElseIf DataType = "整数型" Then
                            SQL1 = "INTEGER(" + TETs.ElementAtOrDefault(I1 - 1).Item("FIELDLENGTH").ToString() + ",0)"
                        ElseIf DataType = "小数型" Then
                            SQL1 = "INTEGER(" + TETs.ElementAtOrDefault(I1 - 1).Item("FIELDLENGTH").ToString() + "," + TETs.ElementAtOrDefault(I1 - 1).Item("FIELDDECIMAL").ToString() + ")"
                        ElseIf DataType = "日期型" Then
                            SQL1 = "TEXT"
                        ElseIf DataType = "图片型" Then
                            SQL1 = "BLOB"
                        ElseIf DataType = "备注型" Then
                            SQL1 = "TEXT(" + TETs.ElementAtOrDefault(I1 - 1).Item("FIELDLENGTH").ToString() + ")"
                        ElseIf DataType = "附件型" Or DataType = "附件图片型" Then
                            SQL1 = "TEXT(255)"
                        End If
                        SQL = SQL + "," + FieldName + " " + SQL1
                        If IsKey Then
                            Str = Str + FieldName + ","
                        End If
                        ' Writes every editable property of the field back to SYS_FIELD by FID;
                        ' optional text properties fall back to "".
                        Ama = New TransactionItem
                        Ama.CommandText = "UPDATE SYS_FIELD SET SEQ=@SEQ,FIELDALIAS=@FIELDALIAS,DATATYPE=@DATATYPE,FIELDADDRESS=@FIELDADDRESS,FIELDLENGTH=@FIELDLENGTH,FIELDDECIMAL=@FIELDDECIMAL,ISKEY=@ISKEY,ISREQUIRED=@ISREQUIRED,REQUIREDMSG=@REQUIREDMSG,ISEDIT=@ISEDIT,ISHIDE=@ISHIDE,FIELDSHEET=@FIELDSHEET,HYPERLINK=@HYPERLINK,ISVIEWDATE=@ISVIEWDATE,ISVIEWTIME=@ISVIEWTIME,FIELDFORMULA=@FIELDFORMULA,FIELDFORMAT=@FIELDFORMAT,ISDATE=@ISDATE,ISTIME=@ISTIME,ISNOTDATA=@ISNOTDATA,ISNOTCLEAR=@ISNOTCLEAR,ISTHE=@ISTHE,IMAGEW=@IMAGEW,IMAGEH=@IMAGEH,ISFC=@ISFC,ISBOOL=@ISBOOL,ISAPP=@ISAPP,DIMID=@DIMID,ISCLIP=@ISCLIP," & _
                                             "FPSIZE=@FPSIZE,FPSUFFIX=@FPSUFFIX,ISHIDEAPP=@ISHIDEAPP WHERE FID=@FID"
                        Ama.CommandType = DbCommandType.Text
                        Ama.Parameters.Clear()
                        Ama.Parameters.AddWithValue("@SEQ", TETs.ElementAtOrDefault(I1 - 1).Item("SEQ"))
                        Ama.Parameters.AddWithValue("@FIELDALIAS", TETs.ElementAtOrDefault(I1 - 1).Item("FIELDALIAS"))
                        Ama.Parameters.AddWithValue("@DATATYPE", TETs.ElementAtOrDefault(I1 - 1).Item("DATATYPE"))
                        Ama.Parameters.AddWithValue("@FIELDSHEET", TETs.ElementAtOrDefault(I1 - 1).Item("FIELDSHEET"))
                        Ama.Parameters.AddWithValue("@FIELDADDRESS", TETs.ElementAtOrDefault(I1 - 1).Item("FIELDADDRESS"))
                        Ama.Parameters.AddWithValue("@FIELDLENGTH", TETs.ElementAtOrDefault(I1 - 1).Item("FIELDLENGTH"))
                        Ama.Parameters.AddWithValue("@FIELDDECIMAL", TETs.ElementAtOrDefault(I1 - 1).Item("FIELDDECIMAL"))
                        Ama.Parameters.AddWithValue("@ISKEY", TETs.ElementAtOrDefault(I1 - 1).Item("ISKEY"))
                        Ama.Parameters.AddWithValue("@ISREQUIRED", TETs.ElementAtOrDefault(I1 - 1).Item("ISREQUIRED"))
                        '必填提示
                        If TETs.ElementAtOrDefault(I1 - 1).Item("REQUIREDMSG") IsNot Nothing Then
                            Ama.Parameters.AddWithValue("@REQUIREDMSG", TETs.ElementAtOrDefault(I1 - 1).Item("REQUIREDMSG"))
                        Else
                            Ama.Parameters.AddWithValue("@REQUIREDMSG", "")
                        End If
                        '超级链接
                        If TETs.ElementAtOrDefault(I1 - 1).Item("HYPERLINK") IsNot Nothing Then
                            Ama.Parameters.AddWithValue("@HYPERLINK", TETs.ElementAtOrDefault(I1 - 1).Item("HYPERLINK"))
                        Else
                            Ama.Parameters.AddWithValue("@HYPERLINK", "")
                        End If
                        '字段公式
                        If TETs.ElementAtOrDefault(I1 - 1).Item("FIELDFORMULA") IsNot Nothing Then
                            Ama.Parameters.AddWithValue("@FIELDFORMULA", TETs.ElementAtOrDefault(I1 - 1).Item("FIELDFORMULA").ToString.Trim)
                        Else
                            Ama.Parameters.AddWithValue("@FIELDFORMULA", "")
                        End If
                        '字段格式
                        If TETs.ElementAtOrDefault(I1 - 1).Item("FIELDFORMAT") IsNot Nothing Then
                            Ama.Parameters.AddWithValue("@FIELDFORMAT", TETs.ElementAtOrDefault(I1 - 1).Item("FIELDFORMAT"))
                        Else
                            Ama.Parameters.AddWithValue("@FIELDFORMAT", "")
                        End If
                        Ama.Parameters.AddWithValue("@ISEDIT", TETs.ElementAtOrDefault(I1 - 1).Item("ISEDIT"))
                        Ama.Parameters.AddWithValue("@ISHIDE", TETs.ElementAtOrDefault(I1 - 1).Item("ISHIDE"))

                        Ama.Parameters.AddWithValue("@ISVIEWDATE", TETs.ElementAtOrDefault(I1 - 1).Item("ISVIEWDATE"))
                        Ama.Parameters.AddWithValue("@ISVIEWTIME", TETs.ElementAtOrDefault(I1 - 1).Item("ISVIEWTIME"))
                        Ama.Parameters.AddWithValue("@ISDATE", TETs.ElementAtOrDefault(I1 - 1).Item("ISDATE"))

                        Ama.Parameters.AddWithValue("@ISTIME", TETs.ElementAtOrDefault(I1 - 1).Item("ISTIME"))
                        Ama.Parameters.AddWithValue("@ISNOTDATA", TETs.ElementAtOrDefault(I1 - 1).Item("ISNOTDATA"))
                        Ama.Parameters.AddWithValue("@ISNOTCLEAR", TETs.ElementAtOrDefault(I1 - 1).Item("ISNOTCLEAR"))
                        Ama.Parameters.AddWithValue("@ISTHE", TETs.ElementAtOrDefault(I1 - 1).Item("ISTHE"))
                        Ama.Parameters.AddWithValue("@IMAGEW", TETs.ElementAtOrDefault(I1 - 1).Item("IMAGEW"))
                        Ama.Parameters.AddWithValue("@IMAGEH", TETs.ElementAtOrDefault(I1 - 1).Item("IMAGEH"))
                        Ama.Parameters.AddWithValue("@ISFC", TETs.ElementAtOrDefault(I1 - 1).Item("ISFC"))
                        Ama.Parameters.AddWithValue("@ISBOOL", TETs.ElementAtOrDefault(I1 - 1).Item("ISBOOL"))
                        Ama.Parameters.AddWithValue("@ISAPP", TETs.ElementAtOrDefault(I1 - 1).Item("ISAPP"))
                        Ama.Parameters.AddWithValue("@DIMID", TETs.ElementAtOrDefault(I1 - 1).Item("DIMID"))
                        Ama.Parameters.AddWithValue("@ISCLIP", TETs.ElementAtOrDefault(I1 - 1).Item("ISCLIP"))

                        Ama.Parameters.AddWithValue("@FPSIZE", TETs.ElementAtOrDefault(I1 - 1).Item("FPSIZE"))
                        Ama.Parameters.AddWithValue("@FPSUFFIX", TETs.ElementAtOrDefault(I1 - 1).Item("FPSUFFIX"))
                        Ama.Parameters.AddWithValue("@ISHIDEAPP", TETs.ElementAtOrDefault(I1 - 1).Item("ISHIDEAPP"))
                        Ama.Parameters.AddWithValue("@FID", TETs.ElementAtOrDefault(I1 - 1).Item("FID"))
                        CmdB.Transaction.Add(Ama)
                    Next
                    Ama = New TransactionItem
                    ' Without keys the column list is simply closed. Otherwise Mid drops the
                    ' trailing comma: keys F_1,F_2 give ",primary key(F_1,F_2))", for example
                    ' CREATE TABLE 'TB' (ID VARCHAR(50),SEQ INT,F_1 TEXT(50),primary key(F_1)).
                    If Str = "" Then
                        Ama.CommandText = SQL + ")"
                    Else
                        Ama.CommandText = SQL + ",primary key(" + Mid(Str, 1, Str.Length - 1) + "))"
                    End If
                    Ama.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(Ama)
                    Ama = New TransactionItem
                    ' Each column is copied by name, from the list the new table is made with (the
                    ' fixed leading columns and the fields), so a moved field keeps its values.
                    Ama.CommandText = CopyByName(SQL, TableName, NewT)
                    Ama.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(Ama)
                Next
                ' Maps known failure texts to plain messages, checked in order: "NULL", then
                ' "PK_T", then "UNIQUE constraint failed"; any other text is shown unchanged.
                RET1 = CmdB.Execute()
                If RET1.ErrMsg <> "" Then
                    Dim EM As String = RET1.ErrMsg
                    If InStr(EM, "NULL") > 0 Then
                        EM = "设置主键的字段，有NULL值存在，请使用更新功能更新NULL值！"
                    ElseIf InStr(EM, "PK_T") > 0 Then
                        EM = "设置主键的字段，有重复值存在，请删除重复数据后再设置主键！"
                    ElseIf InStr(EM, "UNIQUE constraint failed") > 0 Then
                        EM = "设置主键约束失败，可能有空值存在！"
                    End If
                    C1MessageBox.Show(EM, MsgT3 + "E4062", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    Exit Sub
                End If
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3 + "E4063", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                If EW.WorkbookSet.HasLock Then EW.WorkbookSet.ReleaseLock()
            End Try
            ' Reached after a full save or after an exception; validation failures and transaction
            ' errors have already left through Exit Sub.
            W.Close()
        Else
            W.Close()
        End If
    End Sub
    '删除表
    Private Sub B_DelTable_Click(sender As Object, e As RoutedEventArgs) Handles B_DelTable.Click
        ' Asks for confirmation; DeleteTableEvent receives the result.
        C1MessageBox.Show("是否真的要删除选择的表？删除后表和数据不能恢复！", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, AddressOf DeleteTableEvent)
    End Sub
    ''' <summary>
    ''' Refuses "主表" rows and tables that SYS_FORMULA references, either as [name] in the content or
    ''' the condition, or as a detail fill table. For such a table it lists the references in
    ''' ChildQuote and stops. Otherwise the table is recorded in TL1/TL2 for the save, removed from
    ''' "T", and "D" is cleared.
    ''' </summary>
    Private Sub DeleteTableEvent(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            If GridTable.SelectedIndex < 0 Then
                Exit Sub
            End If
            If Ds.Tables("T").Rows(GridTable.SelectedIndex).Item("TABLETYPE") = "主表" Then
                C1MessageBox.Show("模板主表不能删除！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim TableName As String = Ds.Tables("T").Rows(GridTable.SelectedIndex).Item("TABLENAME")
            ' Single quotes in the table name are doubled before the name is placed in the LIKE
            ' and = literals.
            Dim TN As String = Replace(TableName, "'", "''")
            ClearCmdB()
            CmdB.CommandText = "SELECT F.RID,F.FID,F.FORMULANAME,T.TEMPLATENAME FROM SYS_FORMULA AS F LEFT OUTER JOIN SYS_TEMPLATE AS T ON T.RID = F.RID WHERE F.FORMULACONTENT LIKE '%[" + TN + "]%' OR  F.FORMULAWHERE LIKE '%[" + TN + "]%' OR (F.FILLTABLE ='" + TN + "' AND F.ISFILLDETAIL='1')"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim RET1 As DbCommandExecuteResult = CmdB.Execute()
            If RET1.ErrMsg = "" Then
                If RET1.ReaderResult.Rows.Count > 0 Then
                    Dim FW As New C1.WPF.C1Window()
                    Dim FW1 As New ChildQuote
                    FW.Style = Application.Current.Resources("C1WindowStyle")
                    FW1.W = FW
                    FW1.EW = EW
                    FW1.Dt = RET1.ReaderResult
                    FW1.Width = 400
                    FW1.Height = 300
                    FW.Content = FW1
                    FW.ShowMaximizeButton = False '是否显示最大化按钮
                    FW.ShowMinimizeButton = False '是否显示最小化按钮
                    FW.IsResizable = False '是否可以调整大小
                    FW.Header = "引用情况"
                    FW.CenterOnScreen()
                    FW.ShowModal()
                    Exit Sub
                End If
                RET1.ReaderResult = Nothing
                RET1 = Nothing
                GC.Collect()
            Else
                C1MessageBox.Show(RET1.ErrMsg, MsgT3 + "E4058", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            End If
            ' TID and TABLENAME are added together so that TL1 and TL2 stay index-aligned.
            TL1.Add(Ds.Tables("T").Rows(GridTable.SelectedIndex).Item("TID"))
            TL2.Add(Ds.Tables("T").Rows(GridTable.SelectedIndex).Item("TABLENAME"))
            Ds.Tables("T").Rows.RemoveAt(GridTable.SelectedIndex)
            GridTable.ItemsSource = Nothing
            GridTable.ItemsSource = Ds.Tables("T").Rows
            ' The shown rows belong to the deleted table; clearing "D" drops them from the
            ' dataset, so SaveEvent neither validates nor saves them.
            Ds.Tables("D").Rows.Clear()
            GridField.ItemsSource = Nothing
            GridField.ItemsSource = Ds.Tables("D").Rows
        End If
    End Sub
    '排序
    Private Sub B_Sort_Click(sender As Object, e As RoutedEventArgs) Handles B_Sort.Click
        FieldSEQ()
    End Sub
    ''' <summary>
    ''' Prompts only after a field deletion; Yes saves through SaveEvent, and No or Cancel close W
    ''' through SaveEvent's Else branch.
    ''' </summary>
    Private Sub B_Close_Click(sender As Object, e As RoutedEventArgs) Handles B_Close.Click
        If IsEdit = True Then
            C1MessageBox.Show("表或字段已经改变，是否进行保存？", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, AddressOf CloseEvent)
        Else
            W.Close()
        End If
    End Sub
    Private Sub CloseEvent(ByVal Type As Integer)
        SaveEvent(Type)
    End Sub
    ''' <summary>
    ''' Cache shared by all instances, filled on the first call to GetAliasKeyword and reused
    ''' afterwards.
    ''' </summary>
    Private Shared KeyWords As List(Of String)
    ''' <summary>
    ''' True when the alias is a reserved word of the database (the list the SQLite provider gives).
    ''' </summary>
    Friend Shared Function GetAliasKeyword(ByVal FieldAlias As String) As Boolean
        ' The list comes once from the ReservedWords schema of an in-memory SQLite connection;
        ' only the first column of each row is kept. The test is an exact match on the upper-cased
        ' alias.
        If KeyWords Is Nothing Then
            Using Conn As New System.Data.SQLite.SQLiteConnection("Data Source=:memory:")
                Conn.Open()
                KeyWords = Conn.GetSchema("ReservedWords").Rows.Cast(Of System.Data.DataRow).Select(Function(R) R(0).ToString).ToList
            End Using
        End If
        Return KeyWords.Contains(UCase(FieldAlias))
    End Function
    '删除字段
    Private Sub B_DelField_Click(sender As Object, e As RoutedEventArgs) Handles B_DelField.Click
        C1MessageBox.Show("是否真的要删除选择的字段？删除后字段和数据不能恢复！", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, AddressOf DeleteFieldEvent)
    End Sub
    Private Sub DeleteFieldEvent(ByVal Type As Integer)
        DelField(Type)
    End Sub
    ''' <summary>
    ''' Two passes over the selected fields: the first checks every field for references and aborts
    ''' the whole deletion at the first one found; only when all pass does the second record them in
    ''' FL1/FL2/FL3 and remove them from "D". Both passes walk the selection from last to first.
    ''' </summary>
    Private Sub DelField(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            Dim FID, TN, FN, FA As String
            Dim RET1 As DbCommandExecuteResult
            Dim Cnt As Integer = GridField.SelectedItems.Count
            '检查删除的字段是否被其他模块所应用（保存型字段）；等待联机下载
            For I = 1 To Cnt
                FID = (GridField.SelectedItems(Cnt - I).Item("FID"))
                TN = (GridField.SelectedItems(Cnt - I).Item("TABLENAME"))
                FN = (GridField.SelectedItems(Cnt - I).Item("FIELDNAME"))
                FA = (GridField.SelectedItems(Cnt - I).Item("FIELDALIAS"))
                '排序  自定义条件
                For I1 = 1 To Ds.Tables("T").Rows.Count
                    ' A field counts as used by a custom condition or order only where its name is
                    ' followed by a space; for example "F_1 >3" matches F_1, "F_1>3" does not.
                    If InStr(Ds.Tables("T").Rows(I1 - 1).Item("CUSTOMWHERE"), FN + " ") > 0 Or InStr(Ds.Tables("T").Rows(I1 - 1).Item("CUSTOMORDERBY"), FN + " ") > 0 Then
                        C1MessageBox.Show("[" + FA + "]被【自定义条件】或【自定义排序】引用，不能删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                Next
                '字段公式应用
                For I1 = 1 To Ds.Tables("D").Rows.Count
                    ' Formulas of the other shown fields are checked, and the field's own formula
                    ' is skipped through the FID comparison.
                    If InStr(Ds.Tables("D").Rows(I1 - 1).Item("FIELDFORMULA"), FN + " ") > 0 And FID <> Ds.Tables("D").Rows(I1 - 1).Item("FID") Then
                        C1MessageBox.Show("[" + FA + "]被当前表【字段公式】引用，不能删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                Next
                ' Fields parked in "F" belong to other tables; none of their formulas may contain
                ' the name followed by a space.
                For I1 = 1 To Ds.Tables("F").Rows.Count
                    If InStr(Ds.Tables("F").Rows(I1 - 1).Item("FIELDFORMULA"), FN + " ") > 0 Then
                        C1MessageBox.Show("[" + FA + "]被其他表【字段公式】引用，不能删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                Next
                '现行工作流
                ClearCmdB()
                ' The workflow text of this template refers to the field when the name is followed
                ' by "," or "△".
                CmdB.CommandText = "SELECT RID FROM SYS_TEMPLATE WHERE RID='" + Replace(W.Tag, "'", "''") + "' AND (WORKFLOW LIKE '%" + Replace(FN, "'", "''") + ",%' OR WORKFLOW LIKE '%" + Replace(FN, "'", "''") + "△%')"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                RET1 = CmdB.Execute()
                If RET1.ErrMsg = "" Then
                    If RET1.ReaderResult.Rows.Count > 0 Then
                        C1MessageBox.Show("[" + FA + "]被【工作流设置】引用，不能删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    RET1.ReaderResult = Nothing
                    RET1 = Nothing
                    GC.Collect()
                Else
                    C1MessageBox.Show(RET1.ErrMsg, MsgT3 + "E4056", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    Exit Sub
                End If
                ClearCmdB()
                ' Looks for [table].[field] in the formula contents and conditions of every
                ' template; a hit lists the references in ChildQuote and stops the deletion.
                CmdB.CommandText = "SELECT F.RID,F.FID,F.FORMULANAME,T.TEMPLATENAME FROM SYS_FORMULA AS F LEFT OUTER JOIN SYS_TEMPLATE AS T ON T.RID = F.RID WHERE F.FORMULACONTENT LIKE '%[" + Replace(TN, "'", "''") + "].[" + Replace(FN, "'", "''") + "]%' OR  F.FORMULAWHERE LIKE '%[" + Replace(TN, "'", "''") + "].[" + Replace(FN, "'", "''") + "]%'"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                RET1 = CmdB.Execute()
                If RET1.ErrMsg = "" Then
                    If RET1.ReaderResult.Rows.Count > 0 Then
                        Dim FW As New C1.WPF.C1Window()
                        Dim FW1 As New ChildQuote
                        FW.Style = Application.Current.Resources("C1WindowStyle")
                        FW1.W = FW
                        FW1.EW = EW
                        FW1.Dt = RET1.ReaderResult
                        FW1.Width = 400
                        FW1.Height = 300
                        FW.Content = FW1
                        FW.ShowMaximizeButton = False '是否显示最大化按钮
                        FW.ShowMinimizeButton = False '是否显示最小化按钮
                        FW.IsResizable = False '是否可以调整大小
                        FW.Header = "引用情况"
                        FW.CenterOnScreen()
                        FW.ShowModal()
                        Exit Sub
                    End If
                    RET1.ReaderResult = Nothing
                    RET1 = Nothing
                    GC.Collect()
                Else
                    C1MessageBox.Show(RET1.ErrMsg, MsgT3 + "E4057", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    Exit Sub
                End If

            Next
            ' Only reached when no selected field was referenced; the three Collections get one
            ' entry per field, in the same order.
            For I = 1 To Cnt
                '删除的字段编码
                FID = (GridField.SelectedItems(Cnt - I).Item("FID"))
                TN = (GridField.SelectedItems(Cnt - I).Item("TABLENAME"))
                FN = (GridField.SelectedItems(Cnt - I).Item("FIELDNAME"))
                FL1.Add(FID)
                FL2.Add(FN)
                FL3.Add(TN)
                ' Rows are removed by object rather than by index, so earlier removals cannot
                ' shift the later ones.
                Ds.Tables("D").Rows.Remove(GridField.SelectedItems(Cnt - I))
                IsEdit = True
            Next
            GridField.ItemsSource = Nothing
            GridField.ItemsSource = Ds.Tables("D").Rows
        End If
    End Sub
    '清除别名
    Private Sub B_ClearName_Click(sender As Object, e As RoutedEventArgs) Handles B_ClearName.Click
        C1MessageBox.Show("是否重置当前工作表中所有别名？", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, AddressOf ClaerNameEvent)
    End Sub
    ''' <summary>
    ''' Deletes every workbook name that starts with "F_" or "T_" or contains "_ESF", "_SF" or
    ''' "_MF". Indexes run from the last down to the first, so a deletion never shifts a name not
    ''' yet visited. The completion message is shown after the Try block in every case.
    ''' </summary>
    Private Sub ClaerNameEvent(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            Try
                EW.WorkbookSet.GetLock()
                Dim Cnt As Integer = EW.Names.Count
                Dim MName As String
                For I = 1 To Cnt
                    MName = EW.Names(Cnt - I).Name
                    If Left(MName, 2) = "F_" Or Left(MName, 2) = "T_" Or MName.IndexOf("_ESF") >= 0 Or MName.IndexOf("_SF") >= 0 Or MName.IndexOf("_MF") >= 0 Then
                        EW.Names(Cnt - I).Delete()
                    End If
                Next
                EW.WorkbookSet.ReleaseLock()
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
            C1MessageBox.Show("重置别名完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        End If

    End Sub
    ''' <summary>
    ''' Sets one flag (required, editable, hidden column or APP) to True or False on every field of
    ''' the shown table, by the chosen item's text; the " " item changes nothing. Rows parked in "F"
    ''' are not touched.
    ''' </summary>
    Private Sub T_PLYY_SelectedIndexChanged(sender As Object, e As PropertyChangedEventArgs(Of Integer)) Handles T_PLYY.SelectedIndexChanged
        If T_PLYY.SelectedItem.Content <> " " Then
            For I = 1 To Ds.Tables("D").Rows.Count
                If T_PLYY.SelectedItem.Content = "全选必填" Then Ds.Tables("D").Rows(I - 1).Item("ISREQUIRED") = True
                If T_PLYY.SelectedItem.Content = "取消必填" Then Ds.Tables("D").Rows(I - 1).Item("ISREQUIRED") = False
                If T_PLYY.SelectedItem.Content = "全选编辑" Then Ds.Tables("D").Rows(I - 1).Item("ISEDIT") = True
                If T_PLYY.SelectedItem.Content = "取消编辑" Then Ds.Tables("D").Rows(I - 1).Item("ISEDIT") = False
                If T_PLYY.SelectedItem.Content = "全选隐藏列" Then Ds.Tables("D").Rows(I - 1).Item("ISHIDE") = True
                If T_PLYY.SelectedItem.Content = "取消隐藏列" Then Ds.Tables("D").Rows(I - 1).Item("ISHIDE") = False
                If T_PLYY.SelectedItem.Content = "全选APP" Then Ds.Tables("D").Rows(I - 1).Item("ISAPP") = True
                If T_PLYY.SelectedItem.Content = "取消APP" Then Ds.Tables("D").Rows(I - 1).Item("ISAPP") = False
            Next

        End If
    End Sub
    ''' <summary>
    ''' Each new table selection calls ViewField, which parks the previous table's fields in "F" and
    ''' shows the new table's fields in "D".
    ''' </summary>
    Private Sub GridTable_SelectionChanged(ByVal sender As Object, ByVal e As DataGridSelectionChangedEventArgs) Handles GridTable.SelectionChanged
        If GridTable.SelectedItem IsNot Nothing Then
            ViewField(GridTable.SelectedItem.Item("TID"))
        End If
    End Sub
    '当数据类型改变时，联动
    Private Sub DataTypeSelected(ByVal sender As Object, ByVal e As PropertyChangedEventArgs(Of Object))
        Dim C As C1.WPF.C1ComboBox = sender
        Dim CP As C1.WPF.DataGrid.DataGridCellPresenter = C.Parent
        ' Index -1 means the presenter is not on a data row, so there is no row in "D" to update.
        If CP.Row.Index = -1 Then
            Exit Sub
        End If
        If C.SelectedItem IsNot Nothing Then
            If C.SelectedItem = "小数型" Then
                ' Row.Index - 2 turns the grid row into the "D" row, skipping the two header rows.
                Ds.Tables("D").Rows(CP.Row.Index - 2)("FIELDDECIMAL") = 2
            Else
                Ds.Tables("D").Rows(CP.Row.Index - 2)("FIELDDECIMAL") = 0
            End If
            If C.SelectedItem = "整数型" Or C.SelectedItem = "小数型" Then
                Ds.Tables("D").Rows(CP.Row.Index - 2)("FIELDLENGTH") = 18
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISBOOL") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISVIEWDATE") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISVIEWTIME") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISDATE") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISTIME") = False
            ElseIf C.SelectedItem = "日期型" Then
                Ds.Tables("D").Rows(CP.Row.Index - 2)("FIELDLENGTH") = 25

                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISBOOL") = False
            ElseIf C.SelectedItem = "图片型" Then
                Ds.Tables("D").Rows(CP.Row.Index - 2)("FIELDLENGTH") = 50
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISBOOL") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISVIEWDATE") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISVIEWTIME") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISDATE") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISTIME") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISAPP") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISHIDEAPP") = False
            ElseIf C.SelectedItem = "备注型" Then
                Ds.Tables("D").Rows(CP.Row.Index - 2)("FIELDLENGTH") = 4000
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISVIEWDATE") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISVIEWTIME") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISDATE") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISTIME") = False
            Else
                Ds.Tables("D").Rows(CP.Row.Index - 2)("FIELDLENGTH") = 255
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISVIEWDATE") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISVIEWTIME") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISDATE") = False
                Ds.Tables("D").Rows(CP.Row.Index - 2)("ISTIME") = False

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the two-row header. Columns 1–8 and 30–32, 35 and 36 each merge down both header
    ''' rows. Row 0 merges columns 9–21 and 22–29 into group captions above row 1. The block from
    ''' (0,33) to (1,34) spans both rows and two columns.
    ''' </summary>
    Private Sub GridField_MergingCells(ByVal sender As Object, ByVal e As DataGridMergingCellsEventArgs) Handles GridField.MergingCells
        Try
            Dim var As C1.WPF.DataGrid.DataGridCellsRange = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 1))
            var = ExpandRange(var, GridField.GetCell(1, 1))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 2))
            var = ExpandRange(var, GridField.GetCell(1, 2))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 3))
            var = ExpandRange(var, GridField.GetCell(1, 3))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 4))
            var = ExpandRange(var, GridField.GetCell(1, 4))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 5))
            var = ExpandRange(var, GridField.GetCell(1, 5))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 6))
            var = ExpandRange(var, GridField.GetCell(1, 6))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 7))
            var = ExpandRange(var, GridField.GetCell(1, 7))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 8))
            var = ExpandRange(var, GridField.GetCell(1, 8))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 9))
            var = ExpandRange(var, GridField.GetCell(0, 21))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 22))
            var = ExpandRange(var, GridField.GetCell(0, 29))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 30))
            var = ExpandRange(var, GridField.GetCell(1, 30))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 31))
            var = ExpandRange(var, GridField.GetCell(1, 31))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 32))
            var = ExpandRange(var, GridField.GetCell(1, 32))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 33))
            var = ExpandRange(var, GridField.GetCell(1, 34))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 35))
            var = ExpandRange(var, GridField.GetCell(1, 35))
            e.Merge(var)

            var = Nothing
            var = ExpandRange(var, GridField.GetCell(0, 36))
            var = ExpandRange(var, GridField.GetCell(1, 36))
            e.Merge(var)
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E4052", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a range from the top-left cell of currentRange to cell, or a one-cell range when
    ''' currentRange is Nothing; the old bottom-right corner is not kept.
    ''' </summary>
    Public Shared Function ExpandRange(ByVal currentRange As C1.WPF.DataGrid.DataGridCellsRange, ByVal cell As C1.WPF.DataGrid.DataGridCell) As C1.WPF.DataGrid.DataGridCellsRange
        If currentRange Is Nothing Then
            Return New C1.WPF.DataGrid.DataGridCellsRange(cell)
        End If

        Return New C1.WPF.DataGrid.DataGridCellsRange(currentRange.TopLeftCell, cell)
    End Function

    '超级链接
    Private Sub HT(sender As Object, e As RoutedEventArgs)
        Dim CP As C1.WPF.DataGrid.DataGridCellPresenter = CType(sender, Button).Parent
        If CP Is Nothing Then
            Exit Sub
        End If
        GridField.SelectedIndex = CP.Row.Index
        Dim FW As New C1.WPF.C1Window()
        Dim FW1 As New ChildHyperlink
        FW.Style = Application.Current.Resources("C1WindowStyle")

        FW1.G = GridField
        FW1.W = FW
        FW1.Width = 618
        FW1.Height = 245
        FW.Content = FW1
        FW.ShowMaximizeButton = False
        FW.ShowMinimizeButton = False
        FW.IsResizable = False
        FW.Header = "超级链接"
        FW.CenterOnScreen()
        FW.ShowModal()
    End Sub

    '字段控制
    Private Sub KZ(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim CP As C1.WPF.DataGrid.DataGridCellPresenter = CType(sender, Button).Parent
        If CP Is Nothing Then
            Exit Sub
        End If
        GridField.SelectedIndex = CP.Row.Index
        Dim FW As New C1.WPF.C1Window()
        Dim FW1 As New ChildEV
        FW.Style = Application.Current.Resources("C1WindowStyle")
        FW1.RID = W.Tag
        FW1.GD = GridField
        FW1.W = FW
        FW1.Width = 450
        FW1.Height = 340
        FW.Content = FW1
        FW.ShowMaximizeButton = False
        FW.ShowMinimizeButton = False
        FW.IsResizable = False
        FW.Header = "字段控制"
        FW.CenterOnScreen()
        FW.ShowModal()
    End Sub
    '更新语句
    Private Sub GX(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim CP As C1.WPF.DataGrid.DataGridCellPresenter = CType(sender, Button).Parent
        If CP Is Nothing Then
            Exit Sub
        End If
        GridField.SelectedIndex = CP.Row.Index
        Dim FW As New C1.WPF.C1Window()
        Dim FW1 As New ChildSQL
        FW.Style = Application.Current.Resources("C1WindowStyle")
        '传入
        FW1.GD = GridField
        FW1.W = FW
        FW1.Width = 445
        FW1.Height = 200
        FW.Content = FW1
        FW.ShowMaximizeButton = False
        FW.ShowMinimizeButton = False
        FW.IsResizable = False
        FW.Header = "执行SQL语句"
        FW.CenterOnScreen()
        FW.ShowModal()
    End Sub
    ''' <summary>
    ''' Shared handler of buttons B_Content1–6 inside a cell, which is reached as Button →
    ''' StackPanel → DataGridCellPresenter. It chooses which column to edit (custom order, tag,
    ''' condition, formula, file suffix, prompt) and its help text. It then passes these, the row
    ''' item and that table's field rows to SetCondition.
    ''' </summary>
    Private Sub B_Content_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim Content As String = ""
        Dim Str As String = ""
        Dim Description As String = ""
        Dim RowTag As String = ""
        Dim TWhere As System.Collections.Generic.IEnumerable(Of System.Data.Wpf.Sqlite.DataRow)
        Dim SCDC As C1.WPF.DataGrid.DataGridCellPresenter = CType(CType(CType(sender, Button).Parent, StackPanel).Parent, C1.WPF.DataGrid.DataGridCellPresenter)  'Button>StackPanel>DataGridCellPresenter
        If SCDC Is Nothing Then
            Exit Sub
        End If
        TWhere = Nothing
        ' Each branch also takes the fields of the same TID from "D" when "D" has rows, and from
        ' "F" otherwise.
        If sender.Name = "B_Content1" Then
            '排序
            Description = "自定义排序"
            Content = SCDC.Cell.Value("CUSTOMORDERBY")
            RowTag = SCDC.Cell.Value("TID")
            Str = "说明：字段别名 排序类型(ASC 升序 DESC 降序)" + vbCrLf + "示例：[编号] ASC,[姓名] DESC"
            If Ds.Tables("D").Rows.Count > 0 Then
                TWhere = Ds.Tables("D").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            Else
                TWhere = Ds.Tables("F").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            End If
        ElseIf sender.Name = "B_Content2" Then
            '自定义标签
            Description = "自定义标签"
            Content = SCDC.Cell.Value("CUSTOMTAG")
            RowTag = SCDC.Cell.Value("TID")
            Str = "说明：将数据按照规则进行分类显示。" + vbCrLf + "示例：30岁以下@[年龄]<30|30岁至50岁@[年龄]>=30" + vbCrLf + "      并且 [年龄]<=50|50岁以上@[年龄]>50|全部@1=1" + vbCrLf + "解释：标签名称@过滤条件|标签名称@过滤条件|..."
            If Ds.Tables("D").Rows.Count > 0 Then
                TWhere = Ds.Tables("D").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            Else
                TWhere = Ds.Tables("F").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            End If
        ElseIf sender.Name = "B_Content3" Then
            '自定义条件
            Description = "自定义条件"
            Content = SCDC.Cell.Value("CUSTOMWHERE")
            RowTag = SCDC.Cell.Value("TID")
            Str = "说明：过滤报表界面显示的数据。 示例：([姓名]='张三' 或者 [姓名]='李四') 并且 [年龄]>30"
            If Ds.Tables("D").Rows.Count > 0 Then
                TWhere = Ds.Tables("D").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            Else
                TWhere = Ds.Tables("F").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            End If
        ElseIf sender.Name = "B_Content4" Then
            '字段公式
            Description = "字段公式"
            Content = SCDC.Cell.Value("FIELDFORMULA")
            RowTag = SCDC.Cell.Value("TID")
            Str = "说明：设置报表界面显示的字段公式，但不改变数据库内容。"
            If Ds.Tables("D").Rows.Count > 0 Then
                TWhere = Ds.Tables("D").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            Else
                TWhere = Ds.Tables("F").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            End If
        ElseIf sender.Name = "B_Content5" Then
            '文件后缀
            Description = "文件后缀"
            Content = SCDC.Cell.Value("FPSUFFIX")
            RowTag = SCDC.Cell.Value("TID")
            Str = "格式要求:*.jpg;*.png;*.doc"
            If Ds.Tables("D").Rows.Count > 0 Then
                TWhere = Ds.Tables("D").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            Else
                TWhere = Ds.Tables("F").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            End If
        ElseIf sender.Name = "B_Content6" Then
            '字段提示
            Description = "字段提示"
            Content = SCDC.Cell.Value("REQUIREDMSG")
            RowTag = SCDC.Cell.Value("TID")
            Str = ""
            If Ds.Tables("D").Rows.Count > 0 Then
                TWhere = Ds.Tables("D").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            Else
                TWhere = Ds.Tables("F").Rows.Where(Function(Row) Row.Item("TID") = RowTag)
            End If
        End If
        SetCondition(Content, Str, Description, SCDC.Cell.Value, Nothing, Nothing, TWhere)
    End Sub
    '格式
    Private Sub Button_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim S As C1.WPF.C1ComboBoxItem
        ' The sender sits two levels below the cell presenter, so Parent.Parent is the presenter
        ' whose row is edited.
        Dim CP As C1.WPF.DataGrid.DataGridCellPresenter = sender.Parent.Parent
        ' Reads the grid row directly, so here the index includes the two header rows and needs no
        ' offset.
        Dim DT As Integer = GridField.Rows(CP.Row.Index).DataItem("DATATYPEID")
        '如果数据类型不是数字或者日期，提示没有格式可以选择
        If VerID = 2 And DT = 0 Then
            C1MessageBox.Show("此数据类型没有可选择的格式！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        ElseIf DT <> 0 And DT <> 1 And DT <> 2 And DT <> 3 Then
            C1MessageBox.Show("此数据类型没有可选择的格式！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim FW As New C1.WPF.C1Window
        Dim COM As New C1.WPF.C1ComboBox
        FW.Style = Application.Current.Resources("C1WindowStyle")
        COM.Width = 120
        If DT = 1 Or DT = 2 Then
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "0"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "0.0"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "#,##0.00"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "#,##0.0"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "$0.00"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "￥0.00"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "0.00%"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "0%"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "#"
            COM.Items.Add(S)
            FW.Content = COM
        ElseIf DT = 3 Then
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "yyyy年M月d日"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "yyyy年MM月dd日"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "yyyy年M月"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "yyyy年MM月"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "yyyy年M月份"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "yyyy年MM月份"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "M月d日"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "MM月dd日"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "d-MMM"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "d-MMM-yy"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "M/d/yy"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "yyyy/M/d"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "h:mm"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "h:mm:ss"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "HH:mm:ss"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "tt h:mm"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "h时mm分"
            COM.Items.Add(S)
            S = New C1.WPF.C1ComboBoxItem
            S.Content = "h时mm分ss秒"
            COM.Items.Add(S)
            FW.Content = COM
        Else
            Dim SP As New StackPanel
            SP.Margin = New Thickness(5)
            Dim RB1 As New System.Windows.Controls.RadioButton
            RB1.GroupName = "A"
            RB1.FontSize = 12
            RB1.FontFamily = New System.Windows.Media.FontFamily("SimSun")
            RB1.Margin = New Thickness(5)
            RB1.Content = "适用于APP扫码"
            SP.Children.Add(RB1)
            ' RB1 starts checked only when FIELDFORMAT is already "SM"; clicking it while checked
            ' writes "SM" and closes.
            If GridField.Rows(CP.Row.Index).DataItem("FIELDFORMAT") IsNot Nothing Then
                If GridField.Rows(CP.Row.Index).DataItem("FIELDFORMAT") = "SM" Then
                    RB1.IsChecked = True
                Else
                    RB1.IsChecked = False
                End If
            Else
                RB1.IsChecked = False
            End If
            AddHandler RB1.Click,
                Sub(sender2 As Object, e2 As System.Windows.RoutedEventArgs)
                    If RB1.IsChecked = True Then
                        GridField.Rows(CP.Row.Index).DataItem("FIELDFORMAT") = "SM"
                    End If
                    FW.Close()
                End Sub
            Dim RB2 As New System.Windows.Controls.RadioButton
            RB2.GroupName = "A"
            RB2.FontSize = 12
            RB2.FontFamily = New System.Windows.Media.FontFamily("SimSun")
            RB2.Margin = New Thickness(5)
            RB2.Content = "适用于APP拨号"
            SP.Children.Add(RB2)
            ' RB2 starts checked only when FIELDFORMAT is already "TEL"; clicking it while checked
            ' writes "TEL" and closes.
            If GridField.Rows(CP.Row.Index).DataItem("FIELDFORMAT") IsNot Nothing Then
                If GridField.Rows(CP.Row.Index).DataItem("FIELDFORMAT") = "TEL" Then
                    RB2.IsChecked = True
                Else
                    RB2.IsChecked = False
                End If
            Else
                RB2.IsChecked = False
            End If
            AddHandler RB2.Click,
                Sub(sender2 As Object, e2 As System.Windows.RoutedEventArgs)
                    If RB2.IsChecked = True Then
                        GridField.Rows(CP.Row.Index).DataItem("FIELDFORMAT") = "TEL"
                    End If
                    FW.Close()
                End Sub
            FW.Content = SP
        End If
        FW.Header = "格式"
        FW.ShowMaximizeButton = False
        FW.ShowMinimizeButton = False
        FW.IsResizable = False
        FW.CenterOnScreen()
        ' Any item chosen in the combo writes its text as FIELDFORMAT on the clicked row and
        ' closes the picker.
        AddHandler COM.SelectedValueChanged,
            Sub(sender1 As Object, e1 As C1.WPF.PropertyChangedEventArgs(Of Object))
                GridField.Rows(CP.Row.Index).DataItem("FIELDFORMAT") = COM.SelectedItem.Content.ToString
                FW.Close()
            End Sub
        FW.ShowModal()
    End Sub

    ''' <summary>
    ''' On "主表" rows, the check boxes of table columns 7, 8 and 13 are unchecked again as soon as
    ''' they are checked, and edits of columns 4 and 5 end at once.
    ''' </summary>
    Private Sub GridTable_BeganEdit(sender As Object, e As DataGridBeganEditEventArgs) Handles GridTable.BeganEdit
        If e.Column Is Nothing Then Exit Sub
        If e.Column.Index = 7 Or e.Column.Index = 8 Or e.Column.Index = 13 Then
            AddHandler CType(e.EditingElement, CheckBox).Checked,
                Sub(sender1 As Object, e1 As System.Windows.RoutedEventArgs)
                    If sender1.IsChecked = True Then
                        If GridTable.Rows(e.Row.Index).DataItem("TABLETYPE") = "主表" Then
                            sender1.IsChecked = False
                        End If
                    End If
                End Sub
        ElseIf e.Column.Index = 4 Or e.Column.Index = 5 Then
            If GridTable.Rows(e.Row.Index).DataItem("TABLETYPE") = "主表" Then
                GridTable.EndEdit()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Column 6 gets the data type handler. Starting an edit in column 9 sets ISREQUIRED. The check
    ''' boxes of columns 16, 17, 23 and 24 stay checked only for "日期型" fields, column 25 only when
    ''' DATATYPEID is 0, and columns 31 and 32 never when DATATYPEID is 4.
    ''' </summary>
    Private Sub GridField_BeganEdit(sender As Object, e As DataGridBeganEditEventArgs) Handles GridField.BeganEdit
        If e.Column Is Nothing Then Exit Sub
        If e.Column.Index = 6 Then
            AddHandler CType(e.EditingElement, C1.WPF.C1ComboBox).SelectedItemChanged, AddressOf DataTypeSelected
        ElseIf e.Column.Index = 9 Then
            GridField.Rows(e.Row.Index).DataItem("ISREQUIRED") = True
        ElseIf e.Column.Index = 16 Or e.Column.Index = 17 Or e.Column.Index = 23 Or e.Column.Index = 24 Then
            AddHandler CType(e.EditingElement, CheckBox).Checked,
                Sub(sender1 As Object, e1 As System.Windows.RoutedEventArgs)
                    If sender1.IsChecked = True Then
                        If GridField.Rows(e.Row.Index).DataItem("DATATYPE") <> "日期型" Then
                            sender1.IsChecked = False
                        End If
                    End If
                End Sub
        ElseIf e.Column.Index = 25 Then
            AddHandler CType(e.EditingElement, CheckBox).Checked,
                Sub(sender1 As Object, e1 As System.Windows.RoutedEventArgs)
                    If sender1.IsChecked = True Then
                        If GridField.Rows(e.Row.Index).DataItem("DATATYPEID") <> 0 Then
                            sender1.IsChecked = False
                        End If
                    End If
                End Sub
        ElseIf e.Column.Index = 31 Or e.Column.Index = 32 Then
            AddHandler CType(e.EditingElement, CheckBox).Checked,
                Sub(sender1 As Object, e1 As System.Windows.RoutedEventArgs)
                    If sender1.IsChecked = True Then
                        If GridField.Rows(e.Row.Index).DataItem("DATATYPEID") = 4 Then
                            sender1.IsChecked = False
                        End If
                    End If
                End Sub
        End If
    End Sub
End Class
