Imports System.Windows
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports System.IO
Imports SpreadsheetGear
Imports Microsoft.Win32

Partial Public Class ChildOutput
    ''' <summary>
    ''' Set by the code that opens this control, before Loaded runs. CancelButton_Click calls Close
    ''' on it, and so do a successful InputDept, InputUser and InputTemp, so it must not be Nothing
    ''' when those paths run.
    ''' </summary>
    Public W As C1Window
    ''' <summary>
    ''' Mode chosen by the caller before Loaded runs: 1 exports table data, 2 imports table data, 3
    ''' imports users, 4 imports departments, and 5 exports or imports a template depending on GYN.
    ''' Loaded, B_Preview_Click and OKButton_Click all branch on it. Any other value leaves every
    ''' radio button visible and makes OK do nothing.
    ''' </summary>
    Public Type As Integer
    ''' <summary>
    ''' RID filters the table list, the permission rows and every template query, and InputTemp
    ''' stores it as GID of the template it creates. GYN matters only in mode 5, where "G" selects
    ''' template import. When ID is not empty, PreviewData pastes it unquoted inside IN (...), so it
    ''' must already be a SQL list such as 'a','b'. InputData uses it as the parent ID of detail
    ''' rows, and InputUser overwrites it with the last GUID it generates.
    ''' </summary>
    Public RID, GYN, ID As String
    ''' <summary>
    ''' GetTable fills this with the TABLENAME of the main-table row; if several rows are marked as
    ''' main, the last one read wins. PreviewData uses it in subqueries, so a detail table is
    ''' filtered through the owner columns of its main table.
    ''' </summary>
    Public MT As String '主表
    ''' <summary>
    ''' Dt is shared state whose shape depends on the mode. In PreviewData it holds the field list
    ''' of the chosen table; in modes 3 and 4 it holds the departments read by GetDept plus the ZT
    ''' status column. Dp holds the permission rows read by PreviewData. ReplaceFieldName and
    ''' PreviewTemp declare their own Dt, which hides this field inside them.
    ''' </summary>
    Private Dt, Dp As DataTable
    ''' <summary>
    ''' The fields of Dt whose ISHIDE is "0", in SEQ order. The query is deferred, so each Dr.Count
    ''' or Dr(i) walks Dt.Rows again. Header cells, select-list entries and the positions of the
    ''' CUNAME/CDATE captions all rely on this order and count.
    ''' </summary>
    Private Dr As IEnumerable(Of DataRow)
    ''' <summary>
    ''' PreviewTemp opens the template workbook here from the stored FILES bytes and makes it the
    ''' workbook shown through WV.
    ''' </summary>
    Private Workbook1 As IWorkbook
    ''' <summary>
    ''' InputTemp builds a copy of the imported workbook here and deletes its KB_ sheets before the
    ''' bytes are stored in the database.
    ''' </summary>
    Private Workbook2 As IWorkbook
    ''' <summary>
    ''' Workbook set for the workbooks made active in WV: files opened by PreviewInput and the
    ''' template opened by PreviewTemp. Both sets are created with the current culture, so number
    ''' and date text follows the user's regional settings.
    ''' </summary>
    Private WorkbookSet1 As IWorkbookSet = Factory.GetWorkbookSet(System.Globalization.CultureInfo.CurrentCulture)
    ''' <summary>
    ''' A second, separate set that holds only the stripped copy made in InputTemp, so deleting
    ''' sheets there leaves the workbook on screen with its KB sheets.
    ''' </summary>
    Private WorkbookSet2 As IWorkbookSet = Factory.GetWorkbookSet(System.Globalization.CultureInfo.CurrentCulture)

    ''' <summary>
    ''' Configures the control for the mode in Type. It checks that mode's radio button, hides the
    ''' others, takes the Preview and OK captions from application resources, and loads either the
    ''' table list or the departments. Modes 1 and 2 fill C_TableName through GetTable. Modes 3 and
    ''' 4 hide that list and read departments through GetDept, which InputUser and InputDept need in
    ''' Dt. Mode 5 hides the table and address controls, and GYN decides between the import and
    ''' export radio buttons.
    ''' </summary>
    Private Sub ChildOutput_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Type = 1 Then
            ' OK is left as it is here; PreviewData enables it only after it has filled the sheet,
            ' so export saves data that this control loaded.
            R_Out.IsChecked = True
            R_In.Visibility = System.Windows.Visibility.Hidden
            R_User.Visibility = System.Windows.Visibility.Hidden
            R_Dept.Visibility = System.Windows.Visibility.Hidden
            R_OutTemp.Visibility = System.Windows.Visibility.Hidden
            R_InTemp.Visibility = System.Windows.Visibility.Hidden
            Label2.Visibility = System.Windows.Visibility.Hidden
            B_Preview.Content = CType(Application.Current.Resources("P_Output001"), String)
            OKButton.Content = CType(Application.Current.Resources("P_Output002"), String)
            GetTable()
        ElseIf Type = 2 Then
            R_In.IsChecked = True
            R_Out.Visibility = System.Windows.Visibility.Hidden
            R_User.Visibility = System.Windows.Visibility.Hidden
            R_Dept.Visibility = System.Windows.Visibility.Hidden
            R_OutTemp.Visibility = System.Windows.Visibility.Hidden
            R_InTemp.Visibility = System.Windows.Visibility.Hidden
            ' Import can start without a preview, because InputData itself checks that a table is
            ' chosen and that the sheet holds at least two cells.
            OKButton.IsEnabled = True
            B_Preview.Content = CType(Application.Current.Resources("C_Output009"), String)
            OKButton.Content = CType(Application.Current.Resources("C_Output010"), String)
            GetTable()
        ElseIf Type = 3 Then
            R_User.IsChecked = True
            R_Out.Visibility = System.Windows.Visibility.Hidden
            R_In.Visibility = System.Windows.Visibility.Hidden
            R_Dept.Visibility = System.Windows.Visibility.Hidden
            R_OutTemp.Visibility = System.Windows.Visibility.Hidden
            R_InTemp.Visibility = System.Windows.Visibility.Hidden
            Label2.Text = CType(Application.Current.Resources("C_Output011"), String)
            Label1.Visibility = System.Windows.Visibility.Hidden
            C_TableName.Visibility = System.Windows.Visibility.Hidden
            B_Preview.Content = CType(Application.Current.Resources("C_Output009"), String)
            OKButton.Content = CType(Application.Current.Resources("C_Output010"), String)
            GetDept()
        ElseIf Type = 4 Then
            R_Dept.IsChecked = True
            R_Out.Visibility = System.Windows.Visibility.Hidden
            R_In.Visibility = System.Windows.Visibility.Hidden
            R_User.Visibility = System.Windows.Visibility.Hidden
            R_OutTemp.Visibility = System.Windows.Visibility.Hidden
            R_InTemp.Visibility = System.Windows.Visibility.Hidden
            Label2.Text = CType(Application.Current.Resources("C_Output012"), String)
            Label1.Visibility = System.Windows.Visibility.Hidden
            C_TableName.Visibility = System.Windows.Visibility.Hidden
            B_Preview.Content = CType(Application.Current.Resources("C_Output009"), String)
            OKButton.Content = CType(Application.Current.Resources("C_Output010"), String)
            GetDept()
        ElseIf Type = 5 Then
            ' Label2 is cleared first because InputTemp later writes its progress and warnings
            ' there.
            Label2.Text = ""
            R_OutTemp.IsChecked = True
            R_Out.Visibility = System.Windows.Visibility.Hidden
            R_In.Visibility = System.Windows.Visibility.Hidden
            R_User.Visibility = System.Windows.Visibility.Hidden
            R_Dept.Visibility = System.Windows.Visibility.Hidden
            ' "G" selects import: only R_InTemp stays visible and checked, so OKButton_Click
            ' reaches InputTemp and Preview opens a file through PreviewInput. Otherwise R_OutTemp
            ' is checked, so Preview runs PreviewTemp and OK runs OutputTemp.
            If GYN = "G" Then
                Label2.Text = CType(Application.Current.Resources("C_Output025"), String)
                R_OutTemp.Visibility = System.Windows.Visibility.Hidden
                R_InTemp.Visibility = System.Windows.Visibility.Visible
                R_InTemp.IsChecked = True

                B_Preview.Content = CType(Application.Current.Resources("C_Output009"), String)
                OKButton.Content = CType(Application.Current.Resources("C_Output010"), String)
            Else
                R_OutTemp.Visibility = System.Windows.Visibility.Visible
                R_InTemp.Visibility = System.Windows.Visibility.Hidden
                R_OutTemp.IsChecked = True

                B_Preview.Content = CType(Application.Current.Resources("P_Output001"), String)
                OKButton.Content = CType(Application.Current.Resources("P_Output002"), String)
            End If
            Label1.Visibility = System.Windows.Visibility.Hidden
            C_TableName.Visibility = System.Windows.Visibility.Hidden
            DataAddress.Visibility = System.Windows.Visibility.Hidden
        End If

        ' Workbook changes here are wrapped in WV.GetLock and WV.ReleaseLock, as in the other
        ' methods. The sheet tabs are hidden here, and PreviewTemp shows them again because an
        ' exported template spans many sheets.
        WV.GetLock()

        WV.ActiveWorkbook.WindowInfo.DisplayWorkbookTabs = False

        WV.ReleaseLock()

        ' WPF can raise Loaded more than once, for example when the control is put back into the
        ' visual tree. Removing the handler keeps GetTable from adding the same tables to the
        ' combo box a second time.
        RemoveHandler Loaded, AddressOf ChildOutput_Loaded
    End Sub

    ''' <summary>
    ''' Mode 1 builds the export sheet from the database, and mode 5 with export checked builds the
    ''' template workbook. Every other case (data, user, department or template import) asks for a
    ''' file through PreviewInput and shows it.
    ''' </summary>
    Private Sub B_Preview_Click(sender As Object, e As RoutedEventArgs) Handles B_Preview.Click
        If Type = 1 Then
            '输出数据
            PreviewData()
        Else
            If R_OutTemp.IsChecked = True And Type = 5 Then
                '输出模板
                PreviewTemp()
            Else
                '导入模板、数据、部门、人员
                PreviewInput()
            End If
        End If
    End Sub

    ''' <summary>
    ''' OK runs the action of the mode. For mode 5 the radio button set in Loaded picks export or
    ''' import, and nothing happens when neither is checked.
    ''' </summary>
    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        If Type = 1 Then
            '输出数据
            OutputData()
        ElseIf Type = 2 Then
            '导入数据
            InputData()
        ElseIf Type = 4 Then
            '导入部门
            InputDept()
        ElseIf Type = 3 Then
            '导入人员
            InputUser()
        Else
            If R_OutTemp.IsChecked = True And Type = 5 Then
                '输出模板
                OutputTemp()
            ElseIf R_InTemp.IsChecked = True And Type = 5 Then
                '导入模板
                InputTemp()
            End If
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub

    ''' <summary>
    ''' Turns a condition or expression written with Chinese keywords and field aliases into SQL
    ''' text by plain string replacement in a fixed order. " 不属于 " must be replaced before " 属于 ",
    ''' since the second is contained in the first; the other way round, "a 不属于 (1)" would become "a
    ''' 不 IN (1)". Operators are recognised only with one space on each side, and function words
    ''' only when followed directly by "(".
    ''' </summary>
    Private Function ReplaceFieldName(Text As String, Dt As DataTable) As String
        Text = Replace(Text, " 并且 ", " AND ")
        Text = Replace(Text, " 或者 ", " OR ")
        Text = Replace(Text, " 形如 ", " LIKE ")
        Text = Replace(Text, " 不属于 ", " NOT IN ")
        Text = Replace(Text, " 属于 ", " IN ")

        '把系统字段名称显示改为真实名称
        Text = Replace(Text, "[填报人]", "[CUNAME]")
        Text = Replace(Text, "[填报日期]", "[CDATE]")
        Text = Replace(Text, "[最后修改人]", "[EUNAME]")
        Text = Replace(Text, "[最后修改日期]", "[EDATE]")

        '高速按钮
        Text = Replace(Text, "年份(", "YEAR(")
        ' The opening bracket is part of each pattern, so a word such as 月份 inside a field alias
        ' is not touched. For example "年份([填报日期])" first becomes "年份([CDATE])" through the
        ' system-field step above and then "YEAR([CDATE])" here.
        Text = Replace(Text, "月份(", "MONTH(")
        Text = Replace(Text, "日期(", "DAY(")
        Text = Replace(Text, "取年初(", "DBO.GETSW(1,")
        Text = Replace(Text, "取年末(", "DBO.GETSW(2,")
        Text = Replace(Text, "取月初(", "DBO.GETSW(3,")
        Text = Replace(Text, "取月末(", "DBO.GETSW(4,")
        Text = Replace(Text, "取季度(", "DATEPART(Q,")
        Text = Replace(Text, "取周数(", "DATEPART(WK,")
        Text = Replace(Text, "取星期(", "DATEPART(W,")
        Text = Replace(Text, "取天数(", "DATEPART(Y,")
        Text = Replace(Text, "取小时(", "DATEPART(HH,")
        Text = Replace(Text, "取分钟(", "DATEPART(MI,")
        Text = Replace(Text, "取秒(", "DATEPART(SS,")
        Text = Replace(Text, "取毫秒(", "DATEPART(MS,")
        Text = Replace(Text, "日期加减(", "DateAdd(")
        Text = Replace(Text, "日期间隔(", "Datediff(")
        Text = Replace(Text, "取日期部分(", "Convert(")
        Text = Replace(Text, "字符长度(", "LEN(")
        Text = Replace(Text, "取文本左边(", "LEFT(")
        Text = Replace(Text, "取文本右边(", "RIGHT(")
        Text = Replace(Text, "取部分文本(", "SUBSTRING(")
        Text = Replace(Text, "查找文本(", "CHARINDEX(")
        Text = Replace(Text, "文本替换(", "Replace(")
        Text = Replace(Text, "去除文本中左空格(", "Ltrim(")
        Text = Replace(Text, "去除文本中右空格(", "Rtrim(")
        Text = Replace(Text, "数值转字符(", "CAST(")
        Text = Replace(Text, "日期转字符(", "CONVERT(VARCHAR")
        Text = Replace(Text, "字符转日期型(", "CONVERT(DATETIME")
        Text = Replace(Text, "字符转数值型(", "CONVERT(Decimal")
        Text = Replace(Text, "转为大写字符(", "Upper(")
        Text = Replace(Text, "转为小写字符(", "Lower(")
        Text = Replace(Text, "转换拼音码(", "dbo.GetPYM(")
        '列参数替换为字段名，保证SQL查询结果列名不重复
        For Index As Integer = 1 To Dt.Rows.Count
            ' Runs last, so aliases inside the function calls produced above are also replaced. If
            ' the passed Dt holds FIELDALIAS 单价 with FIELDNAME F5, "[单价]*2" becomes "[F5]*2". Only
            ' whole bracketed aliases match, so "[单价X]" is left alone. The Dt parameter hides the
            ' field of the same name.
            Text = Replace(Text, "[" + Dt.Rows(Index - 1)("FIELDALIAS") + "]", "[" + Dt.Rows(Index - 1)("FIELDNAME") + "]")
        Next
        Return Text
    End Function
    '读取部门
    Private Sub GetDept()
        ' Reads every department into Dt with an extra empty ZT column, which InputDept uses as a
        ' per-row status: "待添加" for pending and "添加" for ready to insert. On a query error Dt
        ' keeps its previous value and a message is shown. InputDept calls this again to discard
        ' the rows it added to Dt when an import is cancelled or fails.
        Try
            ClearCmdB()
            CmdB.CommandText = "SELECT DID,PID,DEPTNUMBER,DEPTNAME,DEPTREMARK,DEPTCUSTOMTEXT1,DEPTCUSTOMTEXT2,DEPTCUSTOMTEXT3,'' AS ZT FROM SYS_DEPT"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CmdBER As DbCommandExecuteResult = CmdB.Execute()
            If CmdBER.ErrMsg = "" Then
                Dt = CmdBER.ReaderResult
            Else
                C1MessageBox.Show(CmdBER.ErrMsg, MsgT3 + "E3002", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E3003", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
        End Try
    End Sub
    '输出数据-预览
    Private Sub PreviewData()
        ' Fills the visible sheet with the rows of the chosen table that the user may see. One
        ' batch reads the field list, the table's stored filter and sort, and the user's
        ' permission rows. Visible fields become the header row and the select list, the
        ' permission level adds a row filter, and the data query result is written from row 1
        ' downward. OutputData later saves what this method leaves on the sheet.
        If C_TableName.Text = "" Then
            C1MessageBox.Show(CType(Application.Current.Resources("C_Output013"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim SelectKey As String = ""
        Dim SelectCustomWhere As String = ""
        Dim SelectUCWhere As String = ""
        Dim SelectCustomOrderBy As String = ""
        Dim SelectTable As String = ""
        ' Becomes the lowest REPORTVIEW found across the user's own rows and the rows of groups
        ' linked through SYS_USERS_LINK. Level 0 adds no filter, 1 limits rows to the user's
        ' department, 2 to the departments in LowerDeptID, and 3 to records the user created.
        Dim PurviewView As Integer = 5
        WV.GetLock()
        WV.ActiveWorksheet.Range.ClearContents()
        Dim Cell As IRange = WV.ActiveWorksheet.Cells(0, 0)
        SelectTable = C_TableName.SelectedItem.TAG
        ' The three statements run as one batch, and ReaderDataSet(0), (1) and (2) below are their
        ' results in this order. GetTable stores TABLENAME in Tag; VB names are case-insensitive,
        ' so TAG reads the same late-bound property.
        SQL = "SELECT FIELDALIAS,FIELDNAME,DATATYPEID,FIELDFORMULA,ISHIDE,FIELDFORMAT FROM SYS_VIEW_TABLEFIELD WHERE TABLENAME='" & SelectTable & "' ORDER BY SEQ;"
        SQL += "SELECT CUSTOMWHERE,CUSTOMORDERBY FROM SYS_VIEW_TABLE WHERE TABLENAME='" & SelectTable & "';"
        SQL += "SELECT REPORTVIEW FROM SYS_PURVIEW WHERE (UUID='" & UUID & "' OR UUID IN (SELECT UGID FROM SYS_USERS_LINK WHERE UUID='" & UUID & "')) AND RID='" + RID + "' ORDER BY PID ASC"
        ClearCmdB()
        CmdB.CommandText = SQL
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CmdBER As DbCommandExecuteResult = CmdB.Execute()
        If CmdBER.ErrMsg = "" Then
            Dt = CmdBER.ReaderDataSet(0)
            Dp = CmdBER.ReaderDataSet(2)
            ' Expects a SYS_VIEW_TABLE row for the table. With none, Rows(0) throws, and this
            ' method has no Try block.
            SelectCustomWhere = CmdBER.ReaderDataSet(1).Rows(0).Item("CUSTOMWHERE").ToString()
            SelectCustomOrderBy = CmdBER.ReaderDataSet(1).Rows(0).Item("CUSTOMORDERBY").ToString()
            Dr = From Row In Dt.Rows Where Row.Item("ISHIDE") = "0"
            ' Each header cell in row 0 takes FIELDALIAS (item 0). A field without a formula adds
            ' its FIELDNAME (item 1) to the select list. A field with a formula adds item 3,
            ' FIELDFORMULA, after GetVar and ReplaceFieldName. Each entry ends with a comma, so a
            ' plain field F1 followed by the formula "年份([日期字段])" gives "F1,YEAR([F3]),". The
            ' trailing comma is handled once the table kind is known.
            For Index As Integer = 1 To Dr.Count
                Cell(0, Index - 1).Value = Dr(Index - 1).Item(0).ToString()
                If Dr(Index - 1).Item("FIELDFORMULA").ToString() = "" Then
                    SelectKey += Dr(Index - 1).Item(1).ToString() & ","
                Else
                    SelectKey += ReplaceFieldName(GetVar(Dr(Index - 1).Item(3).ToString(), "", "", ""), Dt) & ","
                End If
            Next
            ' The stored filter goes through GetVar and alias replacement and is wrapped as "AND
            ' (...)", so it can follow either "WHERE 1=1 " or "WHERE ID IN (...)". The stored sort
            ' goes through alias replacement only.
            If SelectCustomWhere <> "" Then
                SelectCustomWhere = GetVar(SelectCustomWhere, "", "", "")
                SelectCustomWhere = ReplaceFieldName(SelectCustomWhere, Dt)
                SelectCustomWhere = "AND (" & SelectCustomWhere & ")"
            End If
            If SelectCustomOrderBy <> "" Then
                SelectCustomOrderBy = ReplaceFieldName(SelectCustomOrderBy, Dt)
                SelectCustomOrderBy = " ORDER BY " & SelectCustomOrderBy
            End If
            For Index As Integer = 1 To Dp.Rows.Count
                If GetPurviewInt(Dp.Rows(Index - 1)("REPORTVIEW")) < PurviewView Then
                    PurviewView = GetPurviewInt(Dp.Rows(Index - 1)("REPORTVIEW"))
                End If
            Next
            If PurviewView = 0 Then
                SelectUCWhere = " AND 1=1"
            ElseIf PurviewView = 1 Then
                ' GetTable sets TabIndex as a marker: 1 for the main table and 2 for the others.
                ' The main table is filtered on its own CDID or CUID column. A detail table is
                ' filtered by the IDs of main-table (MT) rows that pass the same test.
                If C_TableName.SelectedItem.TabIndex = 1 Then
                    SelectUCWhere = " AND CDID='" & UserDeptID & "'"
                Else
                    SelectUCWhere = " AND ID IN (SELECT ID FROM " & MT & " WHERE CDID='" & UserDeptID & "')"
                End If
            ElseIf PurviewView = 2 Then
                '本部门+下级部门
                If C_TableName.SelectedItem.TabIndex = 1 Then
                    ' For this fixed department ID the level-2 filter is dropped and all rows are
                    ' shown, for both table kinds.
                    If UserDeptID = "91c8f637-37a4-4117-992a-d5c425418cd8" Then
                        SelectUCWhere = " AND 1=1"
                    Else
                        SelectUCWhere = " AND CDID IN(" & LowerDeptID & ")"
                    End If
                Else
                    If UserDeptID = "91c8f637-37a4-4117-992a-d5c425418cd8" Then
                        SelectUCWhere = " AND 1=1"
                    Else
                        SelectUCWhere = " AND ID IN (SELECT ID FROM " & MT & " WHERE CDID IN(" & LowerDeptID & "))"
                    End If
                End If
            ElseIf PurviewView = 3 Then
                If C_TableName.SelectedItem.TabIndex = 1 Then
                    SelectUCWhere = " AND CUID ='" & UUID & "'"
                Else
                    SelectUCWhere = " AND ID IN (SELECT ID FROM " & MT & " WHERE CUID='" & UUID & "')"
                End If
            ElseIf PurviewView >= 4 Then ' 4 is no right; 5, no row that grants one
                SelectUCWhere = " AND 1=2"
            End If
        End If
        ' An empty select list means either that no field is visible or that the first batch
        ' failed, since SelectKey is filled only when ErrMsg is empty. In both cases the
        ' C_Output014 text is shown, not ErrMsg.
        If SelectKey.Length = 0 Then
            WV.ReleaseLock()
            C1MessageBox.Show(CType(Application.Current.Resources("C_Output014"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        CmdBER.ReaderResult = Nothing
        GC.Collect()
        ' For the main table, appending CUNAME and CDATE uses up the trailing comma, and their
        ' captions go right after the visible fields; with three visible fields they land in
        ' columns 3 and 4, and the default order is newest first. For detail tables the trailing
        ' comma is cut off, and without a stored sort the rows are ordered by parent ID, then SEQ.
        If C_TableName.SelectedItem.TabIndex = 1 Then
            SelectKey = SelectKey & "CUNAME,CDATE"
            Cell(0, Dr.Count).Value = "填报人"
            Cell(0, Dr.Count + 1).Value = "填报时间"
            If SelectCustomOrderBy = "" Then
                SelectCustomOrderBy = " ORDER BY CDATE DESC"
            End If
        Else
            SelectKey = Left(SelectKey, SelectKey.Length - 1)
            If SelectCustomOrderBy = "" Then
                SelectCustomOrderBy = " ORDER BY ID,SEQ "
            End If
        End If
        ClearCmdB()
        ' "WHERE 1=1" gives the optional fragments a fixed place to attach to, since each of them
        ' starts with AND.
        If ID = "" Then
            CmdB.CommandText = "SELECT " + SelectKey + " FROM " + SelectTable + " WHERE 1=1 " + SelectCustomWhere + SelectUCWhere + SelectCustomOrderBy
        Else
            CmdB.CommandText = "SELECT " + SelectKey + " FROM " + SelectTable + " WHERE ID IN (" & ID & ")" + SelectCustomWhere + SelectUCWhere + SelectCustomOrderBy
        End If
        '对数据进行赋值
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CmdBER1 As DbCommandExecuteResult = CmdB.Execute()
        If CmdBER1.ErrMsg = "" Then
            Dim RowCount As Integer = CmdBER1.ReaderResult.Rows.Count
            Dim ColumnCount As Integer = CmdBER1.ReaderResult.Columns.Count
            ' Result row i goes to sheet row i (row 0 holds the captions), and result column j
            ' goes to sheet column j. This lines up with the captions because SelectKey was built
            ' in Dr order. Formula columns find no FIELDNAME match, so they get type 0 and no
            ' format.
            For Index As Integer = 1 To RowCount
                For Index1 As Integer = 1 To ColumnCount
                    Dim ColumnName As String = CmdBER1.ReaderResult.Columns(Index1 - 1).ColumnName
                    Dim ColumnType As Integer = 0
                    Dim ColumnFormat As String = ""
                    Dim Row1 = From Row In Dt.Rows Where Row.Item("FIELDNAME") = ColumnName
                    If Row1.Count > 0 Then
                        ColumnType = Row1(0).Item("DATATYPEID")
                        ColumnFormat = Row1(0).Item("FIELDFORMAT")
                    End If
                    ' A DBNull value is not Nothing, so it passes this test; its ToString gives
                    ' "", which leaves an empty text in the cell.
                    If CmdBER1.ReaderResult.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing Then
                        ' String columns get the text format "@" before the value is written, so a
                        ' code such as "007" stays text when the cell is edited or re-entered
                        ' later.
                        If CmdBER1.ReaderResult.Columns(Index1 - 1).DataType.ToString() = "System.String" Then
                            Cell(Index, Index1 - 1).NumberFormat = "@"
                        End If
                        ' An image column becomes a picture floating over its cell. It is placed
                        ' 1.5 points in from the cell's top-left corner and is 2 points smaller in
                        ' each direction, so its edges stay inside the grid lines. A buffer of 0
                        ' or 1 byte is skipped, and the cell stays empty.
                        If CmdBER1.ReaderResult.Columns(Index1 - 1).DataType.ToString() = "System.Byte[]" Then
                            Dim ImgBuff As Byte() = CType(CmdBER1.ReaderResult.Rows(Index - 1).Item((Index1 - 1)), Byte())
                            If ImgBuff.Length > 1 Then
                                Dim PicCellx As Double = Cell(Index, Index1 - 1).Worksheet.WindowInfo.ColumnToPoints(Cell(Index, Index1 - 1).Column) + 1.5
                                Dim PicCelly As Double = Cell(Index, Index1 - 1).Worksheet.WindowInfo.RowToPoints(Cell(Index, Index1 - 1).Row) + 1.5
                                Dim PicCellw As Double = Cell(Index, Index1 - 1).Width - 2.0
                                Dim PicCellh As Double = Cell(Index, Index1 - 1).Height - 2.0
                                CType(Cell(Index, Index1 - 1).Worksheet, IWorksheet).Shapes.AddPicture(ImgBuff, PicCellx, PicCelly, PicCellw, PicCellh)
                            End If
                        Else
                            If ColumnType = 7 Then
                                Dim str1 = CmdBER1.ReaderResult.Rows(Index - 1).Item((Index1 - 1)).ToString()
                            Else
                                ' Types 1 to 3 take the field's FIELDFORMAT as the number format
                                ' when one is stored; other types are written from ToString with
                                ' no format.
                                If ColumnType = 1 OrElse ColumnType = 2 OrElse ColumnType = 3 Then
                                    If ColumnFormat <> "" Then
                                        Cell(Index, Index1 - 1).Value() = CmdBER1.ReaderResult.Rows(Index - 1).Item((Index1 - 1)).ToString()
                                        Cell(Index, Index1 - 1).NumberFormat() = ColumnFormat
                                    Else
                                        Cell(Index, Index1 - 1).Value() = CmdBER1.ReaderResult.Rows(Index - 1).Item((Index1 - 1)).ToString()
                                    End If
                                Else
                                    Cell(Index, Index1 - 1).Value() = CmdBER1.ReaderResult.Rows(Index - 1).Item((Index1 - 1)).ToString()
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            ' Export is enabled only after a successful fill, so OutputData saves a sheet that
            ' this method produced.
            OKButton.IsEnabled = True
        Else
            C1MessageBox.Show(CmdBER1.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
        End If
        WV.ReleaseLock()
        CmdBER1.ReaderResult = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Loads a spreadsheet chosen by the user into WorkbookSet1 and makes it the workbook on
    ''' screen. The import methods then read WV.ActiveWorksheet. DataAddress shows the used range,
    ''' which is the area the import loops walk. Any error, including a file that cannot be read,
    ''' shows C_Output027 and releases the lock.
    ''' </summary>
    Private Sub PreviewInput()
        Dim OpenFile As New OpenFileDialog
        OpenFile.Filter = "Excel2003文件(*.xls)|*.xls|Excel2007文件(*.xlsx)|*.xlsx|Excel2007启用宏文件(*.xlsm)|*.xlsm"
        OpenFile.Multiselect = False
        Try
            If OpenFile.ShowDialog() = True Then
                WV.GetLock()
                WV.ActiveWorkbook = WorkbookSet1.Workbooks.OpenFromMemory(StreamToBytes(OpenFile.OpenFile))
                DataAddress.Text = CType(Application.Current.Resources("C_Output015"), String) + WV.ActiveWorksheet.UsedRange.Address
                WV.ReleaseLock()
                OKButton.IsEnabled = True
            End If
        Catch ex As Exception
            C1MessageBox.Show(CType(Application.Current.Resources("C_Output027"), String), MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            WV.ReleaseLock()
            Exit Sub
        End Try
    End Sub
    '导入部门
    Private Sub InputDept()
        ' Reads departments from the sheet into Dt as pending rows. Row 0 is a header, and columns
        ' A to G hold number, name, parent, remark and three custom texts. DgDept then links each
        ' row to its parent, and the linked rows are inserted in one transaction. The parent
        ' column must hold "-1" for a top-level department or the number of its parent, either an
        ' existing department reachable from the top or another row of the sheet. Rows whose
        ' parent cannot be reached stay pending and are not inserted, with no message.
        Dim Cell As IRange = WV.ActiveWorksheet.Cells(0, 0)
        WV.GetLock()
        For Index As Integer = 1 To WV.ActiveWorksheet.UsedRange.RowCount - 1
            ' The check runs against Dt, which already holds the rows added in earlier iterations,
            ' so a number repeated inside the sheet is rejected as well as one already stored. On
            ' a duplicate, GetDept reloads Dt, dropping the rows added so far.
            Dim RCount = From Row In Dt.Rows Where Row.Item("DEPTNUMBER") = Cell(Index, 0).Text
            If RCount.Count > 0 Then
                C1MessageBox.Show("导入的部门编号：" & Cell(Index, 0).Text & "重复，不能导入！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                GetDept()
                WV.ReleaseLock()
                Exit Sub
            End If
            Dim NewRow As DataRow = Dt.NewRow()
            NewRow.Item("DID") = Guid.NewGuid().ToString()
            NewRow.Item("DEPTNUMBER") = Cell(Index, 0).Text
            NewRow.Item("DEPTNAME") = Cell(Index, 1).Text
            NewRow.Item("PID") = Cell(Index, 2).Text
            NewRow.Item("DEPTREMARK") = Cell(Index, 3).Text
            NewRow.Item("DEPTCUSTOMTEXT1") = Cell(Index, 4).Text
            NewRow.Item("DEPTCUSTOMTEXT2") = Cell(Index, 5).Text
            NewRow.Item("DEPTCUSTOMTEXT3") = Cell(Index, 6).Text
            NewRow.Item("ZT") = "待添加"
            Dt.Rows.Add(NewRow)
        Next
        WV.ReleaseLock()
        ' Starts the walk at the top. "-1" matches sheet rows meant as top level, and the fixed
        ' DID matches existing departments whose PID is that value, so their subtrees are searched
        ' too.
        DgDept("-1", "91c8f637-37a4-4117-992a-d5c425418cd8")
        ClearCmdB()
        ' Each statement of this batch is a TransactionItem added below, and CommandText holds
        ' only "A". Only rows that DgDept marked "添加" are inserted, with ADDUID set to the current
        ' UUID.
        CmdB.CommandText = "A"
        CmdB.ExecuteType = DbExecuteType.Transaction
        For Index As Integer = 1 To Dt.Rows.Count
            If Dt.Rows(Index - 1).Item("ZT") = "添加" Then
                Dim TI As New TransactionItem
                TI.CommandText = "INSERT INTO SYS_DEPT(DID,PID,DEPTNUMBER,DEPTNAME,DEPTREMARK,DEPTCUSTOMTEXT1,DEPTCUSTOMTEXT2,DEPTCUSTOMTEXT3,ADDUID) VALUES(@DID,@PID,@DEPTNUMBER,@DEPTNAME,@DEPTREMARK,@DEPTCUSTOMTEXT1,@DEPTCUSTOMTEXT2,@DEPTCUSTOMTEXT3,'" & UUID & "')"
                TI.CommandType = DbCommandType.Text
                TI.Parameters.Clear()
                TI.Parameters.AddWithValue("@DID", Dt.Rows(Index - 1).Item("DID"))
                TI.Parameters.AddWithValue("@PID", Dt.Rows(Index - 1).Item("PID"))
                TI.Parameters.AddWithValue("@DEPTNUMBER", Dt.Rows(Index - 1).Item("DEPTNUMBER"))
                TI.Parameters.AddWithValue("@DEPTNAME", Dt.Rows(Index - 1).Item("DEPTNAME"))
                TI.Parameters.AddWithValue("@DEPTREMARK", Dt.Rows(Index - 1).Item("DEPTREMARK"))
                TI.Parameters.AddWithValue("@DEPTCUSTOMTEXT1", Dt.Rows(Index - 1).Item("DEPTCUSTOMTEXT1"))
                TI.Parameters.AddWithValue("@DEPTCUSTOMTEXT2", Dt.Rows(Index - 1).Item("DEPTCUSTOMTEXT2"))
                TI.Parameters.AddWithValue("@DEPTCUSTOMTEXT3", Dt.Rows(Index - 1).Item("DEPTCUSTOMTEXT3"))
                CmdB.Transaction.Add(TI)
            End If
        Next
        Dim CmdBER As DbCommandExecuteResult = CmdB.Execute()
        If CmdBER.ErrMsg = "" Then
            ' On success the window closes. On failure GetDept reloads Dt, so the pending rows
            ' from this attempt do not linger into a retry.
            C1MessageBox.Show(CType(Application.Current.Resources("C_Output016"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            W.Close()
        Else
            C1MessageBox.Show(CmdBER.ErrMsg, MsgT3 + "E3004", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            GetDept()
        End If
    End Sub
    ''' <summary>
    ''' Walks down the department tree recursively. For the node given by number DN and id DID, it
    ''' visits rows whose PID equals either value. A pending sheet row that names the node by number
    ''' gets PID = DID and ZT "添加", and then each visited row is searched for its own children.
    ''' Example: with sheet rows "D01, Sales, -1" and "D02, East, D01", the first call sets D01's
    ''' PID to the fixed DID, and the call for D01 with its new GUID finds D02 by number and sets
    ''' D02's PID to that GUID. Rows in a parent cycle are never reached.
    ''' </summary>
    Private Sub DgDept(ByVal DN As String, ByVal DID As String)
        Dim Row1 = From Row In Dt.Rows Where Row.Item("PID") = DN Or Row.Item("PID") = DID
        Dim DN1 As String = ""
        For Index As Integer = 1 To Row1.Count
            DN1 = Row1(Index - 1).Item("DEPTNUMBER")
            Dim DID1 As String = Row1(Index - 1).Item("DID")
            If Row1(Index - 1).Item("PID") = DN And Row1(Index - 1).Item("ZT") = "待添加" Then
                Row1(Index - 1).Item("PID") = DID
                Row1(Index - 1).Item("ZT") = "添加"
            End If
            ' A row whose own DID is the fixed start value is not descended into, because that
            ' call would repeat the top-level search and recurse without end.
            If DID1 <> "91c8f637-37a4-4117-992a-d5c425418cd8" Then
                DgDept(DN1, DID1)
            End If
        Next
    End Sub
    '导入人员
    Private Sub InputUser()
        Dim Cell As IRange = WV.ActiveWorksheet.Cells(0, 0)
        Dim DeptID As String = "91c8f637-37a4-4117-992a-d5c425418cd8"
        Try
            WV.GetLock()
            For Index As Integer = 1 To WV.ActiveWorksheet.UsedRange.RowCount - 1
                ID = Guid.NewGuid().ToString()
                Cell(Index, 17).Value = ID
            Next
            ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.ExecuteType = DbExecuteType.Transaction
            For Index = 1 To WV.ActiveWorksheet.UsedRange.RowCount - 1
                Dim TI As New TransactionItem
                ' The department is the first Dt row whose DEPTNAME equals column G; a name with
                ' no match, or an empty one, falls back to the fixed DID. Dt must have been loaded
                ' by GetDept in Loaded; if it is Nothing, the loop throws and the Catch shows
                ' E3006.
                DeptID = "91c8f637-37a4-4117-992a-d5c425418cd8"
                For Index1 As Integer = 1 To Dt.Rows.Count
                    If Dt.Rows(Index1 - 1).Item("DEPTNAME") = Cell(Index, 6).Text Then
                        DeptID = Dt.Rows(Index1 - 1).Item("DID").ToString()
                        Exit For
                    End If
                Next
                TI.CommandText = "INSERT INTO SYS_USER(UUID,USERNAME,LOGINNAME,USERPASS,USERMOBILE,USEREMAIL,DID,ISENABLE,ISMANAGE,ISDESIGN,ISGROUP,ISBULLETIN," +
                                    "ISANIMATION,USERREMARK,CUSTOMTEXT1,CUSTOMTEXT2,CUSTOMTEXT3,CUSTOMTEXT4,CUSTOMTEXT5,CUSTOMINT1,CUSTOMINT2,CUSTOMDATE1,CUSTOMDATE2,SKIN,ISRL," +
                                    "MODULEWIDTH,USERLOCK,ADDUID,ISAPP) VALUES(@UUID,@USERNAME,@LOGINNAME,@USERPASS,@USERMOBILE,@USEREMAIL,@DID," +
                                    "@ISENABLE,'0','0','0','0','0',@USERREMARK,@CUSTOMTEXT1," +
                                    "@CUSTOMTEXT2,@CUSTOMTEXT3,@CUSTOMTEXT4,@CUSTOMTEXT5,@CUSTOMINT1,@CUSTOMINT2," +
                                    "@CUSTOMDATE1,@CUSTOMDATE2,'','1','','0',@ADDUID,'1')"
                TI.Parameters.AddWithValue("@UUID", Cell(Index, 17).Text)
                TI.Parameters.AddWithValue("@USERNAME", Cell(Index, 0).Text)
                TI.Parameters.AddWithValue("@LOGINNAME", Cell(Index, 1).Text)
                ' Encrypt receives the login name followed by the text of column C, so login "li"
                ' with "123" passes "li123".
                TI.Parameters.AddWithValue("@USERPASS", Encrypt(Cell(Index, 1).Text.ToString + Cell(Index, 2).Text.ToString, ""))
                TI.Parameters.AddWithValue("@USERMOBILE", Cell(Index, 3).Text)
                TI.Parameters.AddWithValue("@USEREMAIL", Cell(Index, 4).Text)
                TI.Parameters.AddWithValue("@DID", DeptID)
                TI.Parameters.AddWithValue("@ISENABLE", Cell(Index, 5).Text)
                TI.Parameters.AddWithValue("@USERREMARK", Cell(Index, 7).Text)
                TI.Parameters.AddWithValue("@CUSTOMTEXT1", Cell(Index, 8).Text)
                TI.Parameters.AddWithValue("@CUSTOMTEXT2", Cell(Index, 9).Text)
                TI.Parameters.AddWithValue("@CUSTOMTEXT3", Cell(Index, 10).Text)
                TI.Parameters.AddWithValue("@CUSTOMTEXT4", Cell(Index, 11).Text)
                TI.Parameters.AddWithValue("@CUSTOMTEXT5", Cell(Index, 12).Text)
                ' CInt of an empty cell's Value (Nothing) gives 0. Text that is not a number
                ' throws and ends the import through the Catch, and nothing is written because
                ' Execute has not run yet.
                TI.Parameters.AddWithValue("@CUSTOMINT1", CInt(Cell(Index, 13).Value))
                TI.Parameters.AddWithValue("@CUSTOMINT2", CInt(Cell(Index, 14).Value))
                TI.Parameters.AddWithValue("@CUSTOMDATE1", Cell(Index, 15).Text)
                TI.Parameters.AddWithValue("@CUSTOMDATE2", Cell(Index, 16).Text)
                TI.Parameters.AddWithValue("@ADDUID", UUID)
                TI.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(TI)
            Next
            ' Here the workbook lock is still held while the batch runs. On failure the window
            ' stays open, and the GUIDs remain in column R.
            Dim CmdBER As DbCommandExecuteResult = CmdB.Execute()
            If CmdBER.ErrMsg = "" Then
                C1MessageBox.Show(CType(Application.Current.Resources("C_Output017"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                W.Close()
            Else
                C1MessageBox.Show(CmdBER.ErrMsg, MsgT3 + "E3005", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            End If
            WV.ReleaseLock()
        Catch ex As Exception
            If WV.ActiveWorkbookSet.HasLock = True Then
                WV.ReleaseLock()
            End If
            C1MessageBox.Show(ex.Message, MsgT3 + "E3006", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Fills C_TableName with the tables of RID, ordered main table ("主表") first, then detail
    ''' tables ("明细表"), then any other kind, each group by SEQ. The first item, selected at the end,
    ''' is therefore the main table whenever one exists. Content shows TABLEALIAS, Tag keeps
    ''' TABLENAME, and TabIndex is reused as a marker (1 for main, 2 otherwise) that PreviewData and
    ''' InputData read. A failed query shows no message and leaves the list empty.
    ''' </summary>
    Private Sub GetTable()
        ClearCmdB()
        CmdB.CommandText = "SELECT TABLEALIAS,TABLENAME,TABLETYPE FROM SYS_VIEW_TABLE WHERE RID='" & RID & "' ORDER BY CASE TABLETYPE WHEN '主表' THEN 1 WHEN '明细表' THEN 2 ELSE 3 END,SEQ ASC"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CmdBER As DbCommandExecuteResult = CmdB.Execute()
        If CmdBER.ErrMsg = "" Then
            For index = 1 To CmdBER.ReaderResult.Rows.Count
                Dim i1 As New C1ComboBoxItem
                i1.Content = CmdBER.ReaderResult.Rows(index - 1).Item("TABLEALIAS").ToString()
                i1.Tag = CmdBER.ReaderResult.Rows(index - 1).Item("TABLENAME").ToString()
                If CmdBER.ReaderResult.Rows(index - 1).Item("TABLETYPE").ToString() = "主表" Then
                    i1.TabIndex = 1
                    MT = CmdBER.ReaderResult.Rows(index - 1).Item("TABLENAME").ToString()
                Else
                    i1.TabIndex = 2
                End If
                C_TableName.Items.Add(i1)
            Next
        End If
        If C_TableName.Items.Count > 0 Then
            C_TableName.SelectedIndex = 0
        End If
        CmdBER.ReaderResult = Nothing
        GC.Collect()
    End Sub
    '输出数据
    Private Sub OutputData()
        ' Saves the workbook on screen, which PreviewData filled, to a file the user picks.
        ' FilterIndex is 1-based and follows the order of the filter string: 1 gives .xls
        ' (Excel8), 2 gives .xlsx, and anything else gives .xlsm. A user-log entry records the
        ' table and either the ID list or that all permitted rows were exported.
        Dim ExcelFile As New SaveFileDialog()
        ExcelFile.DefaultExt = "xlsx"
        ExcelFile.Filter = CType(Application.Current.Resources("C_Output022"), String) + "(*.xls)|*.xls|" + CType(Application.Current.Resources("C_Output023"), String) + "(*.xlsx)|*.xlsx|" + CType(Application.Current.Resources("C_Output024"), String) + "(*.xlsm)|*.xlsm"
        If ExcelFile.ShowDialog() = True Then
            Dim ExcelData() As Byte
            Try
                WV.GetLock()
                If ExcelFile.FilterIndex = 1 Then
                    ExcelData = WV.ActiveWorkbook.SaveToMemory(FileFormat.Excel8)
                ElseIf ExcelFile.FilterIndex = 2 Then
                    ExcelData = WV.ActiveWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbook)
                Else
                    ExcelData = WV.ActiveWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbookMacroEnabled)
                End If
                ' Closing the BinaryWriter also closes the stream from OpenFile, so the file is
                ' complete before the success message appears.
                Dim bw As New BinaryWriter(ExcelFile.OpenFile())
                bw.Write(ExcelData)
                bw.Flush()
                bw.Close()
                WV.ReleaseLock()
                C1MessageBox.Show(CType(Application.Current.Resources("C_Output018"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                If ID = "" Then
                    UserLog("批量导出", C_TableName.Text + "中所有权限范围内数据。")
                Else
                    UserLog("批量导出", C_TableName.Text + "中(" + ID + ")数据。")

                End If
            Catch ex As Exception
                WV.ReleaseLock()
                C1MessageBox.Show(ex.Message, MsgT3 + "E3007", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                Exit Sub
            End Try
        End If
    End Sub
    '输入数据
    Private Sub InputData()
        ' Imports the rows of the sheet on screen into the chosen table. Row 0 is matched to field
        ' captions: for each field in SEQ order, the first column whose header equals its
        ' FIELDALIAS is used. Fields without a column are left out, and columns without a field
        ' are ignored. FColl, CColl and DColl are parallel 1-based Collections holding the field
        ' name, DATATYPEID and sheet column. All rows go into one transaction, so a single bad row
        ' writes nothing.
        If C_TableName.Text = "" Then
            C1MessageBox.Show(CType(Application.Current.Resources("C_Output013"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        WV.GetLock()
        Dim CC As Integer = WV.ActiveWorksheet.UsedRange.Cells.CellCount
        WV.ReleaseLock()
        ' Fewer than two used cells means the sheet holds at most one header cell, so there is
        ' nothing to import.
        If CC < 2 Then
            C1MessageBox.Show(CType(Application.Current.Resources("C_Output026"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Try
            PBLoad.IsIndeterminate = True
            ' The buttons are disabled and the progress bar runs while the import works; the paths
            ' below set them back.
            SetButton(False)
            WV.GetLock()
            Dim FColl As New Collection
            Dim CColl As New Collection
            Dim DColl As New Collection
            Dim SQL, SQLV As String
            Dim FN1, FN2 As String
            Dim CI As Integer
            Dim Cell As IRange = WV.ActiveWorksheet.Cells(0, 0)
            ClearCmdB()
            CmdB.CommandText = "SELECT FIELDALIAS,FIELDNAME,DATATYPEID FROM SYS_VIEW_TABLEFIELD WHERE TABLENAME='" & C_TableName.SelectedItem.TAG & "' ORDER BY SEQ"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CmdBER As DbCommandExecuteResult = CmdB.Execute()
            If CmdBER.ErrMsg = "" Then
                For Index As Integer = 1 To CmdBER.ReaderResult.Rows.Count
                    CI = -1
                    For Index1 As Integer = 1 To WV.ActiveWorksheet.UsedRange.ColumnCount
                        If CmdBER.ReaderResult.Rows(Index - 1)(0).ToString() = Cell(0, Index1 - 1).Text Then
                            CI = Index1 - 1
                            Exit For
                        End If
                    Next
                    If CI >= 0 Then
                        FColl.Add(CmdBER.ReaderResult.Rows(Index - 1)(1).ToString())
                        CColl.Add(CmdBER.ReaderResult.Rows(Index - 1)(2))
                        DColl.Add(CI)
                    End If
                Next
                ' For the main table, each ID is one fresh GUID followed by the sheet row number,
                ' such as "<guid>1" and "<guid>2", so IDs are unique within the import. CUID,
                ' CDID, CUNAME and CDATE record the importing user and the time.
                If C_TableName.SelectedItem.TabIndex = 1 Then
                    FN1 = C_TableName.SelectedItem.Tag
                    FN2 = Guid.NewGuid().ToString()
                    ClearCmdB()
                    CmdB.CommandText = "A"
                    CmdB.ExecuteType = DbExecuteType.Transaction
                    CmdB.CommandType = DbCommandType.Text
                    For Index = 1 To WV.ActiveWorksheet.UsedRange.RowCount - 1
                        Dim TI As New TransactionItem
                        SQL = " Insert Into " + FN1 + "(ID,CUID,CDID,CUNAME,CDATE,"
                        SQLV = "'" + FN2 + Index.ToString() + "','" + UUID + "','" + UserDeptID + "',@CUNAME," + GetDateTimeFormat() + ","
                        TI.Parameters.AddWithValue("@CUNAME", UserName)
                        For Index1 As Integer = 1 To FColl.Count
                            SQL += FColl(Index1).ToString() + ","
                            ' Values depend on DATATYPEID. Types 1 and 2 write 0 for an empty cell
                            ' and otherwise pass the cell's Value as a parameter. Type 3 writes
                            ' NULL for an empty cell and otherwise the text. Type 4 writes NULL
                            ' whatever the cell holds, and any other type writes the text. Text
                            ' values lose their single quotes, so "O'Neil" is stored as "ONeil".
                            ' Parameter names follow the field's position in FColl, so the third
                            ' matched field is @P3.
                            If CColl(Index1) = 1 Or CColl(Index1) = 2 Then
                                If Cell(Index, DColl(Index1)).Text = "" Then
                                    SQLV += "0,"
                                Else
                                    SQLV += "@P" + Index1.ToString() + ","
                                    TI.Parameters.AddWithValue("@P" + Index1.ToString(), Cell(Index, DColl(Index1)).Value.ToString())
                                End If
                            ElseIf CColl(Index1) = 3 Then
                                If Cell(Index, DColl(Index1)).Text = "" Then
                                    SQLV += "null,"
                                Else
                                    SQLV += "@P" + Index1.ToString() + ","
                                    TI.Parameters.AddWithValue("@P" + Index1.ToString(), Replace(Cell(Index, DColl(Index1)).Text, "'", ""))
                                End If
                            ElseIf CColl(Index1) = 4 Then
                                SQLV += "null,"
                            Else
                                SQLV += "@P" + Index1.ToString() + ","
                                TI.Parameters.AddWithValue("@P" + Index1.ToString(), Replace(Cell(Index, DColl(Index1)).Text, "'", ""))
                            End If
                        Next
                        ' When no field matched, no statement is added for the row. Otherwise the
                        ' last comma of both lists is cut before they are closed.
                        If FColl.Count > 0 Then
                            TI.CommandText = Left(SQL, SQL.Length - 1) + ") Values(" + Left(SQLV, SQLV.Length - 1) + ")"
                            CmdB.Transaction.Add(TI)
                        End If
                    Next
                    ' The workbook lock is released before the batch runs, so the sheet is not
                    ' held during the database call.
                    WV.ReleaseLock()
                    CmdBER = CmdB.Execute()
                    If CmdBER.ErrMsg = "" Then
                        PBLoad.IsIndeterminate = False
                        SetButton(True)
                        C1MessageBox.Show(CType(Application.Current.Resources("C_Output019"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                        UserLog("批量导入", C_TableName.Text)
                    Else
                        PBLoad.IsIndeterminate = False
                        SetButton(True)
                        ' A primary-key violation reported by the database is replaced by the
                        ' C_Output020 text; other errors are shown as they are.
                        If InStr(CmdBER.ErrMsg, "PRIMARY KEY") > 0 Then
                            CmdBER.ErrMsg = CType(Application.Current.Resources("C_Output020"), String)
                        End If
                        C1MessageBox.Show(CmdBER.ErrMsg, MsgT3 + "E3008", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                    End If
                End If
                ' Detail rows need the parent record's ID, and without one the import stops before
                ' anything is built. SEQ is 100000 plus the sheet row number, so row 1 gets
                ' 100001, and rows keep their sheet order when read back by ID,SEQ.
                If C_TableName.SelectedItem.TabIndex = 2 Then
                    If ID = "" Then
                        WV.ReleaseLock()
                        PBLoad.IsIndeterminate = False
                        SetButton(True)
                        C1MessageBox.Show(CType(Application.Current.Resources("C_Output021"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    ClearCmdB()
                    CmdB.CommandText = "A"
                    CmdB.ExecuteType = DbExecuteType.Transaction
                    CmdB.CommandType = DbCommandType.Text
                    FN1 = C_TableName.SelectedItem.Tag
                    For Index = 1 To WV.ActiveWorksheet.UsedRange.RowCount - 1
                        Dim TI As New TransactionItem
                        SQL = "Insert Into " + FN1 + "(ID,SEQ,"
                        SQLV = "'" + ID + "'," + (100000 + Index).ToString() + ","
                        For Index1 As Integer = 1 To FColl.Count
                            SQL += FColl(Index1).ToString() + ","
                            If CColl(Index1) = 1 Or CColl(Index1) = 2 Then
                                If Cell(Index, DColl(Index1)).Text = "" Then
                                    SQLV += "0,"
                                Else
                                    SQLV += "@P" + Index1.ToString() + ","
                                    TI.Parameters.AddWithValue("@P" + Index1.ToString(), Cell(Index, DColl(Index1)).Value.ToString())
                                End If
                            ElseIf CColl(Index1) = 3 Then
                                If Cell(Index, DColl(Index1)).Text = "" Then
                                    SQLV += "null,"
                                Else
                                    SQLV += "@P" + Index1.ToString() + ","
                                    TI.Parameters.AddWithValue("@P" + Index1.ToString(), Replace(Cell(Index, DColl(Index1)).Text, "'", ""))
                                End If
                            ElseIf CColl(Index1) = 4 Then
                                SQLV += "null,"
                            Else
                                SQLV += "@P" + Index1.ToString() + ","
                                TI.Parameters.AddWithValue("@P" + Index1.ToString(), Replace(Cell(Index, DColl(Index1)).Text, "'", ""))
                            End If
                        Next
                        If FColl.Count > 0 Then
                            TI.CommandText = Left(SQL, SQL.Length - 1) + ") Values(" + Left(SQLV, SQLV.Length - 1) + ")"
                            CmdB.Transaction.Add(TI)
                        End If
                    Next
                    WV.ReleaseLock()
                    CmdBER = CmdB.Execute()
                    If CmdBER.ErrMsg = "" Then
                        PBLoad.IsIndeterminate = False
                        SetButton(True)
                        C1MessageBox.Show(CType(Application.Current.Resources("C_Output019"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                        UserLog("批量导入", C_TableName.Text)
                    Else
                        PBLoad.IsIndeterminate = False
                        SetButton(True)
                        If InStr(CmdBER.ErrMsg, "PRIMARY KEY") > 0 Then
                            CmdBER.ErrMsg = CType(Application.Current.Resources("C_Output020"), String)
                        End If
                        C1MessageBox.Show(CmdBER.ErrMsg, MsgT3 + "E3009", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                    End If
                End If
            Else
                WV.ReleaseLock()
                PBLoad.IsIndeterminate = False
                SetButton(True)
                C1MessageBox.Show(CmdBER.ErrMsg, MsgT3 + "E3010", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            End If
            CmdBER.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            If WV.ActiveWorkbookSet.HasLock = True Then
                WV.ReleaseLock()
            End If
            PBLoad.IsIndeterminate = False
            SetButton(True)
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            Exit Sub
        End Try
    End Sub
    '输出模板-预览
    Private Sub PreviewTemp()
        ' Builds an exportable template workbook without writing to the database. The template's
        ' own file is opened, then eleven result sets describing the template are written into
        ' sheets named KB_..., one per set, with column names in the first row. The statements run
        ' as one batch, and ReaderDataSet(0) to (10) follow their order. Workflow takes only the
        ' row with the highest ID. Auto-number rows are those named, quotes removed, in
        ' SOURCEALIAS of fill entries with FILLTYPE 2. Permissions are those of one fixed UUID.
        SQL = "SELECT * FROM SYS_TEMPLATE WHERE RID='" + RID + "';" +
           "SELECT * FROM SYS_TABLE WHERE RID='" + RID + "';" +
           "SELECT * FROM SYS_FIELD WHERE TID IN (SELECT TID FROM SYS_TABLE WHERE RID='" + RID + "') ORDER BY SEQ;" +
           "SELECT * FROM SYS_FORMULA WHERE RID='" + RID + "' ORDER BY SEQ;" +
           "SELECT * FROM SYS_FORMULA_FILL WHERE RID='" + RID + "' ORDER BY ID;" +
           "SELECT * FROM SYS_FORMULA_LIST WHERE RID='" + RID + "' ORDER BY ID;" +
           "SELECT * FROM SYS_FORMULA_TABLE WHERE FID IN (SELECT FID FROM SYS_FORMULA WHERE RID='" & RID & "') ORDER BY FTID;" +
           "SELECT * FROM SYS_FORMULA_LIST_TREE WHERE FID IN (SELECT FID FROM SYS_FORMULA WHERE RID='" & RID & "');" +
           "SELECT * FROM SYS_WORKFLOW WHERE RID='" + RID + "' AND ID = (SELECT MAX(ID) FROM SYS_WORKFLOW WHERE RID='" + RID + "');" +
           "SELECT * FROM SYS_AUTOID WHERE NAME IN (SELECT REPLACE(SOURCEALIAS,'''','') FROM SYS_FORMULA_FILL WHERE FILLTYPE = 2 AND RID ='" & RID & "' ) ORDER BY SEQ;" +
           "SELECT * FROM SYS_PURVIEW WHERE  RID='" + RID + "' AND UUID ='0e6c2110-37a6-40e0-8fd9-a82edad11bae';"
        ClearCmdB()
        CmdB.CommandText = SQL
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        '打开数据
        Dim CmdBER As DbCommandExecuteResult = CmdB.Execute()
        If CmdBER.ErrMsg = "" Then
            Try
                Dim tmpByte As Byte()
                Dim Dt As DataTable = CmdBER.ReaderDataSet(0)
                ' The first template row must exist and carry FILES bytes; otherwise Rows(0) or
                ' the cast throws into the Catch below.
                tmpByte = CType(Dt.Rows(0).Item("FILES"), Byte())     '模板文件数据
                WV.GetLock()
                Workbook1 = WorkbookSet1.Workbooks.OpenFromMemory(tmpByte)
                WV.ActiveWorkbook = Workbook1
                WV.ActiveWorkbookWindowInfo.DisplayWorkbookTabs = True
                Dim newSheet As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dim r1 As IRange = newSheet.Range
                Dim r As IRange = newSheet.Range
                ' KB_Property keeps "VER" in A1 and VerNum in A2, which InputTemp compares with
                ' its own VerNum. Template columns start at column B (Cells(0, Index1), not Index1
                ' - 1), so the second and third columns of the SELECT * land in C2 and D2, the
                ' cells InputTemp reads as template number and name.
                newSheet.Name = "KB_Property"
                r1.Item("A1").Value = "VER"
                r1.Item("A2").Value = VerNum
                r1.Item("A18:K18").Merge()
                r1.Item("A18").Interior.Color = SpreadsheetGear.Color.FromArgb(255, 255, 0, 0)
                r1.Item("A18").Value = "不要随意修改导出的模板格式及设置，避免导入模板时出错！"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1).Value = CName
                    ' Byte columns, such as the template file itself, are left out, and DBNull
                    ' values leave the cell empty.
                    If Dt.Rows(0).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(0).Item(Index1 - 1)) AndAlso Dt.Rows(0).Item(Index1 - 1).GetType().ToString() <> "System.Byte[]" Then
                        Dim CV As String = CType(Dt.Rows(0).Item(Index1 - 1), String)
                        r.Cells(1, Index1).Value = CV
                    End If
                Next
                '表结构
                Dim newSheet1 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(1)
                r1 = newSheet1.Range
                r = newSheet1.Range
                newSheet1.Name = "KB_Table"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                    Next
                Next
                '字段结构
                Dim newSheet2 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(2)
                r1 = newSheet2.Range
                r = newSheet2.Range
                newSheet2.Name = "KB_Field"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                    Next
                Next
                '公式结构
                Dim newSheet3 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(3)
                r1 = newSheet3.Range
                r = newSheet3.Range
                newSheet3.Name = "KB_Formula"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                    Next
                Next
                '公式填充
                Dim newSheet4 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(4)
                r1 = newSheet4.Range
                r = newSheet4.Range
                newSheet4.Name = "KB_Formula_Fill"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = "'" + CV
                        End If
                    Next
                Next
                '公式填充列表
                Dim newSheet5 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(5)
                r1 = newSheet5.Range
                r = newSheet5.Range
                newSheet5.Name = "KB_Formula_List"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                    Next
                Next
                '公式表结构
                Dim newSheet6 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(6)
                r1 = newSheet6.Range
                r = newSheet6.Range
                newSheet6.Name = "KB_Formula_Table"
                ' Column E (index 4) of KB_Formula_Table holds the "忽略" flag, a YES/NO list that
                ' defaults to NO on each data row. InputTemp lets a link to a missing table
                ' through when the flag is YES and then disables that formula. This header
                ' survives only if the result set has at most four columns, because the loop
                ' writes headers from column A onward.
                r.Cells(0, 4).Value = "忽略"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                        ' The validation is added on the first column pass of each row, and the
                        ' HasValidation test skips it on later passes.
                        If r.Cells(Index, 4).HasValidation = False Then
                            r.Cells(Index, 4).Validation.Add(ValidationType.List, ValidationAlertStyle.Stop, ValidationOperator.Equal, "YES,NO", "")
                            r.Cells(Index, 4).Value = "NO"
                        End If
                    Next
                Next

                '公式列表树
                Dim newSheet7 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(7)
                r1 = newSheet7.Range
                r = newSheet7.Range
                newSheet7.Name = "KB_Formula_Tree"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                    Next
                Next

                '工作流
                Dim newSheet8 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(8)
                r1 = newSheet8.Range
                r = newSheet8.Range
                newSheet8.Name = "KB_Workflow"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                    Next
                Next
                '自动编号
                Dim newSheet9 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(9)
                r1 = newSheet9.Range
                r = newSheet9.Range
                newSheet9.Name = "KB_AutoID"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                    Next
                Next
                '模板权限
                Dim newSheet10 As IWorksheet = WV.ActiveWorkbook.Worksheets.Add()
                Dt = CmdBER.ReaderDataSet(10)
                r1 = newSheet10.Range
                r = newSheet10.Range
                newSheet10.Name = "KB_Purview"
                For Index1 = 1 To Dt.Columns.Count
                    Dim CName As String = Dt.Columns(Index1 - 1).ColumnName
                    r.Cells(0, Index1 - 1).Value = CName
                    For Index = 1 To Dt.Rows.Count
                        If Dt.Rows(Index - 1).Item(Index1 - 1) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(Index - 1).Item(Index1 - 1)) Then
                            Dim CV As String = CType(Dt.Rows(Index - 1).Item(Index1 - 1), String)
                            r.Cells(Index, Index1 - 1).Value = CV
                        End If
                    Next
                Next

                ' Selecting the first sheet when it is visible makes the view open on it.
                If WV.ActiveWorkbook.Sheets(0).Visible = SheetVisibility.Visible Then
                    WV.ActiveWorkbook.Sheets(0).Select()
                End If

                WV.ReleaseLock()
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                If WV.ActiveWorkbookSet.HasLock = True Then
                    WV.ReleaseLock()
                End If
            End Try
        Else
            C1MessageBox.Show(CmdBER.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
        End If
        CmdBER = Nothing
        ClearCmdB()
        OKButton.IsEnabled = True
    End Sub
    '输出模板
    Private Sub OutputTemp()
        ' Uses the same save path as OutputData, applied to the template workbook built by
        ' PreviewTemp; the log entry records RID.
        Dim ExcelFile As New SaveFileDialog()
        ExcelFile.DefaultExt = "xlsx"
        ExcelFile.Filter = CType(Application.Current.Resources("C_Output022"), String) + "(*.xls)|*.xls|" + CType(Application.Current.Resources("C_Output023"), String) + "(*.xlsx)|*.xlsx|" + CType(Application.Current.Resources("C_Output024"), String) + "(*.xlsm)|*.xlsm"
        If ExcelFile.ShowDialog() = True Then
            Dim ExcelData() As Byte
            Try
                WV.GetLock()
                If ExcelFile.FilterIndex = 1 Then
                    ExcelData = WV.ActiveWorkbook.SaveToMemory(FileFormat.Excel8)
                ElseIf ExcelFile.FilterIndex = 2 Then
                    ExcelData = WV.ActiveWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbook)
                Else
                    ExcelData = WV.ActiveWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbookMacroEnabled)
                End If
                Dim bw As New BinaryWriter(ExcelFile.OpenFile())
                bw.Write(ExcelData)
                bw.Flush()
                bw.Close()
                WV.ReleaseLock()
                C1MessageBox.Show(CType(Application.Current.Resources("C_Output018"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                UserLog("模板导出", RID)
            Catch ex As Exception
                WV.ReleaseLock()
                C1MessageBox.Show(ex.Message, MsgT3 + "E3007", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                Exit Sub
            End Try
        End If
    End Sub
    '导入模板
    Private Sub InputTemp()
        ' Creates a new template from a workbook exported by PreviewTemp. After checking the KB
        ' sheets and the version, it gives new ids and names to the tables and formulas and
        ' rewrites references to them inside the KB sheets. It then queues inserts for the
        ' template, permissions, tables, fields, formulas and related rows, DDL for the new tables
        ' and columns, the template file without KB sheets, and a field-counter update, all in one
        ' transaction. Nothing reaches the database before the final Execute, so an exception
        ' while building writes nothing, although the edits to the sheets on screen remain.
        WV.GetLock()
        Try
            Dim ConstKey As New Collection
            Dim WS As IWorksheet
            ' A missing required sheet puts a warning in Label2 and stops the import.
            ' KB_Formula_Table is optional and is tested where it is used.
            If WV.ActiveWorkbook.Worksheets("KB_Property") Is Nothing Then
                Label2.Text = "警告：不是模板文件，不能导入！"
                WV.ReleaseLock()
                Exit Sub
            End If
            If WV.ActiveWorkbook.Worksheets("KB_Table") Is Nothing Then
                Label2.Text = "警告：缺少表结构不能导入！"
                WV.ReleaseLock()
                Exit Sub
            End If
            If WV.ActiveWorkbook.Worksheets("KB_Field") Is Nothing Then
                Label2.Text = "警告：缺少字段结构不能导入！"
                WV.ReleaseLock()
                Exit Sub
            End If
            If WV.ActiveWorkbook.Worksheets("KB_Formula") Is Nothing Then
                Label2.Text = "警告：缺少公式结构不能导入！"
                WV.ReleaseLock()
                Exit Sub
            End If
            If WV.ActiveWorkbook.Worksheets("KB_Formula_Fill") Is Nothing Then
                Label2.Text = "警告：缺少公式填充不能导入！"
                WV.ReleaseLock()
                Exit Sub
            End If
            If WV.ActiveWorkbook.Worksheets("KB_AutoID") Is Nothing Then
                Label2.Text = "警告：缺少自动编号结构不能导入！"
                WV.ReleaseLock()
                Exit Sub
            End If
            If WV.ActiveWorkbook.Worksheets("KB_Purview") Is Nothing Then
                Label2.Text = "警告：缺少权限结构不能导入！"
                WV.ReleaseLock()
                Exit Sub
            End If
            WS = WV.ActiveWorkbook.Worksheets("KB_Property")
            ' An empty A2 means no version was found. A version above VerNum means the file comes
            ' from a newer program and is refused; the comparison is late bound.
            If WS.Range("A2").Cells(0, 0).Value Is Nothing Then
                Label2.Text = "警告：没有识别到版本号！"
                WV.ReleaseLock()
                Exit Sub
            End If
            If WS.Range("A2").Cells(0, 0).Value > VerNum Then
                Label2.Text = "警告：版本号过高，不能导入！"
                WV.ReleaseLock()
                Exit Sub
            End If
            Label2.Text = "正在执行导入，请稍后..."
            ' A new RID for the template being created. It hides the RID field, which is stored as
            ' GID through Me.RID instead.
            Dim RID As String = Guid.NewGuid().ToString()
            Dim TNUM As String = WS.Range("C2").Cells(0, 0).Value
            Dim TNAME As String = WS.Range("D2").Cells(0, 0).Value
            WS.Range("C2").Cells(0, 0).Interior.ColorIndex = -2
            WS.Range("D2").Cells(0, 0).Interior.ColorIndex = -2
            Dim SelectTID As String = ""
            ' Builds a quoted list from column D of KB_Formula_Table (table id and name joined by
            ' "|"), doubling inner quotes. The SQL closes the list with "''", so the trailing
            ' comma is harmless: rows "T1|N1" and "T2|N2" give IN('T1|N1','T2|N2','').
            If WV.ActiveWorkbook.Worksheets("KB_Formula_Table") IsNot Nothing Then
                For Index As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_Table").UsedRange.RowCount - 1
                    SelectTID += "'" + Replace(WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(Index, 3).Text, "'", "''") + "',"
                Next
            End If
            ClearCmdB()
            SQL = "SELECT RID FROM SYS_VIEW_TEMPLATE WHERE TEMPLATENUMBER='" & Replace(TNUM, "'", "''") & "';" +
                    "SELECT RID FROM SYS_VIEW_TEMPLATE WHERE TEMPLATENAME='" & Replace(TNAME, "'", "''") & "';"
            If SelectTID <> "" Then
                ' Finds existing tables whose current id and name, or whose recorded old id and
                ' name, match a link; "||" is the SQL string concatenation operator. The first
                ' matching row in this order wins below.
                SQL += "SELECT TID,TABLENAME,TABLEALIAS,OLDTID,OLDTNN,OLDTNA FROM SYS_TABLE WHERE OLDTID || '|' || OLDTNN IN(" & SelectTID & "'') OR TID || '|' || TABLENAME IN(" & SelectTID & "'') ORDER BY OLDTNN DESC,TABLENAME ASC;"
            End If
            CmdB.CommandText = SQL
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CmdBER1 As DbCommandExecuteResult = CmdB.Execute()
            If CmdBER1.ErrMsg = "" Then
                ' A clash on number or name highlights C2 or D2 in yellow, shows KB_Property and
                ' stops, so the user can edit the cell and press OK again.
                If CmdBER1.ReaderDataSet(0).Rows.Count > 0 Then
                    Label2.Text = "警告：模板编号已经存在，请在黄色区域进行修改！"
                    WS.Range("C2").Cells(0, 0).Interior.Color = SpreadsheetGear.Color.FromArgb(255, 255, 255, 0)
                    WS.Select()
                    WV.ReleaseLock()
                    Exit Sub
                End If
                If CmdBER1.ReaderDataSet(1).Rows.Count > 0 Then
                    Label2.Text = "警告：模板名称已经存在，请在黄色区域进行修改！"
                    WS.Range("D2").Cells(0, 0).Interior.Color = SpreadsheetGear.Color.FromArgb(255, 255, 255, 0)
                    WS.Select()
                    WV.ReleaseLock()
                    Exit Sub
                End If
                If SelectTID <> "" Then
                    If WV.ActiveWorkbook.Worksheets("KB_Formula_Table") IsNot Nothing Then
                        ' Each formula link must point at a table that exists now. On a match,
                        ' columns C and D are set to that table's current alias and
                        ' "TID|TABLENAME". With no match and no YES in column E, the cells are
                        ' highlighted and the import stops. With YES, the link stays as it is and
                        ' its formula is disabled later.
                        For i = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_Table").UsedRange.RowCount - 1
                            Dim bFind As Boolean = False
                            For j = 1 To CmdBER1.ReaderDataSet(2).Rows.Count
                                If WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 3).Text = CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("OLDTID").ToString() + "|" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("OLDTNN").ToString() Or
                                    WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 3).Text = CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TID").ToString() + "|" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLENAME").ToString() Then
                                    WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 2).Value = CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLEALIAS").ToString()
                                    WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 3).Value = CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TID").ToString() + "|" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLENAME").ToString()
                                    bFind = True
                                    Exit For
                                End If
                            Next
                            If Not bFind And WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 4).Text <> "YES" Then
                                WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 2).Interior.Color = SpreadsheetGear.Color.FromArgb(255, 255, 255, 0)
                                WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 4).Interior.Color = SpreadsheetGear.Color.FromArgb(255, 255, 255, 0)
                                WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Select()
                                Label2.Text = "警告：表间公式来源或者目的表不存在,可以忽略并导入！"
                                WV.ReleaseLock()
                                Exit Sub
                            Else
                                WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 2).Interior.ColorIndex = -2
                                WV.ActiveWorkbook.Worksheets("KB_Formula_Table").Cells(i, 4).Interior.ColorIndex = -2
                            End If
                        Next
                        ' References "[old name]" in the formula sheets are rewritten to the
                        ' current names of the matched tables. This covers KB_Formula columns G
                        ' and H, KB_Formula_List column D, and KB_Formula_Tree columns B and D;
                        ' KB_Formula_Fill column D uses aliases instead of names.
                        For i = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula").UsedRange.RowCount - 1
                            For j = 1 To CmdBER1.ReaderDataSet(2).Rows.Count
                                WV.ActiveWorkbook.Worksheets("KB_Formula").Cells(i, 6).Value = Replace(WV.ActiveWorkbook.Worksheets("KB_Formula").Cells(i, 6).Text, "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("OLDTNN").ToString() + "]", "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLENAME").ToString() + "]")
                                WV.ActiveWorkbook.Worksheets("KB_Formula").Cells(i, 7).Value = Replace(WV.ActiveWorkbook.Worksheets("KB_Formula").Cells(i, 7).Text, "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("OLDTNN").ToString() + "]", "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLENAME").ToString() + "]")
                            Next
                        Next
                        For i = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_List").UsedRange.RowCount - 1
                            For j = 1 To CmdBER1.ReaderDataSet(2).Rows.Count
                                WV.ActiveWorkbook.Worksheets("KB_Formula_List").Cells(i, 3).Value = Replace(WV.ActiveWorkbook.Worksheets("KB_Formula_List").Cells(i, 3).Text, "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("OLDTNN").ToString() + "]", "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLENAME").ToString() + "]")
                            Next
                        Next
                        For i = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_Fill").UsedRange.RowCount - 1
                            For j = 1 To CmdBER1.ReaderDataSet(2).Rows.Count
                                WV.ActiveWorkbook.Worksheets("KB_Formula_Fill").Cells(i, 3).Value = Replace(WV.ActiveWorkbook.Worksheets("KB_Formula_Fill").Cells(i, 3).Text, "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("OLDTNA").ToString() + "]", "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLEALIAS").ToString() + "]")
                            Next
                        Next
                        For i = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_Tree").UsedRange.RowCount - 1
                            For j = 1 To CmdBER1.ReaderDataSet(2).Rows.Count
                                WV.ActiveWorkbook.Worksheets("KB_Formula_Tree").Cells(i, 1).Value = Replace(WV.ActiveWorkbook.Worksheets("KB_Formula_Tree").Cells(i, 1).Text, "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("OLDTNN").ToString() + "]", "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLENAME").ToString() + "]")
                                WV.ActiveWorkbook.Worksheets("KB_Formula_Tree").Cells(i, 3).Value = Replace(WV.ActiveWorkbook.Worksheets("KB_Formula_Tree").Cells(i, 3).Text, "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("OLDTNN").ToString() + "]", "[" + CmdBER1.ReaderDataSet(2).Rows(j - 1).Item("TABLENAME").ToString() + "]")
                            Next
                        Next
                    End If
                End If
                ' GetTFID supplies one new table name per KB_Table data row, matched by position:
                ' TFIDS(i - 1) belongs to sheet row i.
                Dim ItemCount As Integer = WV.ActiveWorkbook.Worksheets("KB_Table").UsedRange.RowCount - 1
                Dim TFIDS As String() = Split(GetTFID(1, ItemCount), ",")
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Transaction
                CmdB.Transaction.Clear()
                Dim TI As New TransactionItem
                TI.CommandType = DbCommandType.Text
                ' FILES, ICO, BACKIMG and APPFILE start as NULL, and a later statement in this
                ' batch writes the stripped workbook bytes to FILES. Settings come from row 2 of
                ' KB_Property and are found by header name through GetCellsValue, so the column
                ' order there does not matter.
                TI.CommandText = "INSERT INTO SYS_TEMPLATE(RID,TEMPLATENUMBER,TEMPLATENAME,GID,FILES,ISENABLE,ISQUERY,ISGRIDLINE,ISHEADING,ISSHEET,ISHSCROLLBAR,ISVSCROLLBAR,ISZERO,ISPROTECT,ISSUPER,ISHIDESAVE,ISHIDEPRINT,ISHIDEOUT,ISHIDEPIC,ISHIDEIR,ISHIDEIRS,ISHIDEDR,ISHIDESUBMIT,ISHIDEBACK,ISHIDETOOL,ISFC,WINDOWW,WINDOWH,ISHIDEFIND,ISHIDEUPLOAD,ISMAXWINDOW,ISFLOW,FLOWREMARK,WORKFLOW,ICO,ADDNAME,SELCOLOR,ISERRMSG,BACKIMG,BACKOPA,BACKFILL,ISPOP,UUID,DLLFILE,CLASSNAME,FRL,ISHIDECAMERA,ISCLOSEMSG,CLOSETIPS,ISHIDEADDUSER,ISHIDEADDDATE,ISHIDEALTERUSER,ISHIDEALTERDATE,TITLECOLOR,DOUBLECLICK,ISLEFTTAB,ISAPP,ISHIDESAVENEW,ISSAVEMSG,APPFILE,TIPS,OUTPUTSET,ISOOBEP,ISHIDEPROG,ISAPPSUPER,BATCHID,ISHIDEPREVIEW,FORMLAYOUT,ISPRINTVERIFY,ISWINDOWMAX,ISCLOSESAVE,ISENTERTAB,ISPOSITIONRECOVERY,ISHYNOTMSG) VALUES(@RID,@TEMPLATENUMBER,@TEMPLATENAME,@GID,NULL,@ISENABLE,@ISQUERY,@ISGRIDLINE,@ISHEADING,@ISSHEET,@ISHSCROLLBAR,@ISVSCROLLBAR,@ISZERO,@ISPROTECT,@ISSUPER,@ISHIDESAVE,@ISHIDEPRINT,@ISHIDEOUT,@ISHIDEPIC,@ISHIDEIR,@ISHIDEIRS,@ISHIDEDR,@ISHIDESUBMIT,@ISHIDEBACK,@ISHIDETOOL,@ISFC,@WINDOWW,@WINDOWH,@ISHIDEFIND,@ISHIDEUPLOAD,@ISMAXWINDOW,@ISFLOW,@FLOWREMARK,@WORKFLOW,NULL,@ADDNAME,@SELCOLOR,@ISERRMSG,NULL,@BACKOPA,@BACKFILL,@ISPOP,@UUID,@DLLFILE,@CLASSNAME,@FRL,@ISHIDECAMERA,@ISCLOSEMSG,@CLOSETIPS,@ISHIDEADDUSER,@ISHIDEADDDATE,@ISHIDEALTERUSER,@ISHIDEALTERDATE,@TITLECOLOR,@DOUBLECLICK,@ISLEFTTAB,@ISAPP,@ISHIDESAVENEW,@ISSAVEMSG,NULL,@TIPS,@OUTPUTSET,@ISOOBEP,@ISHIDEPROG,@ISAPPSUPER,@BATCHID,@ISHIDEPREVIEW,@FORMLAYOUT,@ISPRINTVERIFY,@ISWINDOWMAX,@ISCLOSESAVE,@ISENTERTAB,@ISPOSITIONRECOVERY,@ISHYNOTMSG)"
                TI.Parameters.AddWithValue("@RID", RID)
                TI.Parameters.AddWithValue("@TEMPLATENUMBER", TNUM)
                TI.Parameters.AddWithValue("@TEMPLATENAME", TNAME)
                TI.Parameters.AddWithValue("@GID", Me.RID)
                TI.Parameters.AddWithValue("@ISENABLE", GetCellsValue(WS, 1, "ISENABLE"))
                TI.Parameters.AddWithValue("@ISQUERY", GetCellsValue(WS, 1, "ISQUERY"))
                TI.Parameters.AddWithValue("@ISGRIDLINE", GetCellsValue(WS, 1, "ISGRIDLINE"))
                TI.Parameters.AddWithValue("@ISHEADING", GetCellsValue(WS, 1, "ISHEADING"))
                TI.Parameters.AddWithValue("@ISSHEET", GetCellsValue(WS, 1, "ISSHEET"))
                TI.Parameters.AddWithValue("@ISHSCROLLBAR", GetCellsValue(WS, 1, "ISHSCROLLBAR"))
                TI.Parameters.AddWithValue("@ISVSCROLLBAR", GetCellsValue(WS, 1, "ISVSCROLLBAR"))
                TI.Parameters.AddWithValue("@ISZERO", GetCellsValue(WS, 1, "ISZERO"))
                TI.Parameters.AddWithValue("@ISPROTECT", GetCellsValue(WS, 1, "ISPROTECT"))
                TI.Parameters.AddWithValue("@ISSUPER", GetCellsValue(WS, 1, "ISSUPER"))
                TI.Parameters.AddWithValue("@ISHIDESAVE", GetCellsValue(WS, 1, "ISHIDESAVE"))
                TI.Parameters.AddWithValue("@ISHIDEPRINT", GetCellsValue(WS, 1, "ISHIDEPRINT"))
                TI.Parameters.AddWithValue("@ISHIDEPREVIEW", GetCellsValue(WS, 1, "ISHIDEPREVIEW"))
                TI.Parameters.AddWithValue("@ISHIDEOUT", GetCellsValue(WS, 1, "ISHIDEOUT"))
                TI.Parameters.AddWithValue("@ISHIDEPIC", GetCellsValue(WS, 1, "ISHIDEPIC"))
                TI.Parameters.AddWithValue("@ISHIDEIR", GetCellsValue(WS, 1, "ISHIDEIR"))
                TI.Parameters.AddWithValue("@ISHIDEIRS", GetCellsValue(WS, 1, "ISHIDEIRS"))
                TI.Parameters.AddWithValue("@ISHIDEDR", GetCellsValue(WS, 1, "ISHIDEDR"))
                TI.Parameters.AddWithValue("@ISHIDESUBMIT", GetCellsValue(WS, 1, "ISHIDESUBMIT"))
                TI.Parameters.AddWithValue("@ISHIDEBACK", GetCellsValue(WS, 1, "ISHIDEBACK"))
                TI.Parameters.AddWithValue("@ISHIDETOOL", GetCellsValue(WS, 1, "ISHIDETOOL"))
                TI.Parameters.AddWithValue("@ISFC", GetCellsValue(WS, 1, "ISFC"))
                TI.Parameters.AddWithValue("@WINDOWW", GetCellsValue(WS, 1, "WINDOWW"))
                TI.Parameters.AddWithValue("@WINDOWH", GetCellsValue(WS, 1, "WINDOWH"))
                TI.Parameters.AddWithValue("@ISHIDEFIND", GetCellsValue(WS, 1, "ISHIDEFIND"))
                TI.Parameters.AddWithValue("@ISHIDEUPLOAD", GetCellsValue(WS, 1, "ISHIDEUPLOAD"))
                TI.Parameters.AddWithValue("@ISMAXWINDOW", GetCellsValue(WS, 1, "ISMAXWINDOW"))
                TI.Parameters.AddWithValue("@ISFLOW", GetCellsValue(WS, 1, "ISFLOW"))
                TI.Parameters.AddWithValue("@FLOWREMARK", GetCellsValue(WS, 1, "FLOWREMARK"))
                TI.Parameters.AddWithValue("@WORKFLOW", GetCellsValue(WS, 1, "WORKFLOW"))
                TI.Parameters.AddWithValue("@ADDNAME", GetCellsValue(WS, 1, "ADDNAME"))
                TI.Parameters.AddWithValue("@SELCOLOR", GetCellsValue(WS, 1, "SELCOLOR"))
                TI.Parameters.AddWithValue("@ISERRMSG", GetCellsValue(WS, 1, "ISERRMSG"))
                TI.Parameters.AddWithValue("@BACKOPA", GetCellsValue(WS, 1, "BACKOPA"))
                TI.Parameters.AddWithValue("@BACKFILL", GetCellsValue(WS, 1, "BACKFILL"))
                TI.Parameters.AddWithValue("@ISPOP", GetCellsValue(WS, 1, "ISPOP"))
                TI.Parameters.AddWithValue("@UUID", GetCellsValue(WS, 1, "UUID"))
                TI.Parameters.AddWithValue("@DLLFILE", GetCellsValue(WS, 1, "DLLFILE"))
                TI.Parameters.AddWithValue("@CLASSNAME", GetCellsValue(WS, 1, "CLASSNAME"))
                TI.Parameters.AddWithValue("@FRL", GetCellsValue(WS, 1, "FRL"))
                TI.Parameters.AddWithValue("@ISHIDECAMERA", GetCellsValue(WS, 1, "ISHIDECAMERA"))
                TI.Parameters.AddWithValue("@ISCLOSEMSG", GetCellsValue(WS, 1, "ISCLOSEMSG"))
                TI.Parameters.AddWithValue("@CLOSETIPS", GetCellsValue(WS, 1, "CLOSETIPS"))
                TI.Parameters.AddWithValue("@ISHIDEADDUSER", GetCellsValue(WS, 1, "ISHIDEADDUSER"))
                TI.Parameters.AddWithValue("@ISHIDEADDDATE", GetCellsValue(WS, 1, "ISHIDEADDDATE"))
                TI.Parameters.AddWithValue("@ISHIDEALTERUSER", GetCellsValue(WS, 1, "ISHIDEALTERUSER"))
                TI.Parameters.AddWithValue("@ISHIDEALTERDATE", GetCellsValue(WS, 1, "ISHIDEALTERDATE"))
                TI.Parameters.AddWithValue("@TITLECOLOR", GetCellsValue(WS, 1, "TITLECOLOR"))
                TI.Parameters.AddWithValue("@DOUBLECLICK", GetCellsValue(WS, 1, "DOUBLECLICK"))
                TI.Parameters.AddWithValue("@ISLEFTTAB", GetCellsValue(WS, 1, "ISLEFTTAB"))
                TI.Parameters.AddWithValue("@ISAPP", GetCellsValue(WS, 1, "ISAPP"))
                TI.Parameters.AddWithValue("@ISHIDESAVENEW", GetCellsValue(WS, 1, "ISHIDESAVENEW"))
                TI.Parameters.AddWithValue("@ISSAVEMSG", GetCellsValue(WS, 1, "ISSAVEMSG"))
                TI.Parameters.AddWithValue("@TIPS", GetCellsValue(WS, 1, "TIPS"))
                TI.Parameters.AddWithValue("@OUTPUTSET", GetCellsValue(WS, 1, "OUTPUTSET"))
                TI.Parameters.AddWithValue("@ISOOBEP", GetCellsValue(WS, 1, "ISOOBEP"))
                TI.Parameters.AddWithValue("@ISHIDEPROG", GetCellsValue(WS, 1, "ISHIDEPROG"))
                TI.Parameters.AddWithValue("@ISAPPSUPER", GetCellsValue(WS, 1, "ISAPPSUPER"))
                TI.Parameters.AddWithValue("@BATCHID", GetCellsValue(WS, 1, "BATCHID"))
                TI.Parameters.AddWithValue("@FORMLAYOUT", GetCellsValue(WS, 1, "FORMLAYOUT"))
                TI.Parameters.AddWithValue("@ISPRINTVERIFY", GetCellsValue(WS, 1, "ISPRINTVERIFY"))
                TI.Parameters.AddWithValue("@ISWINDOWMAX", GetCellsValue(WS, 1, "ISWINDOWMAX"))
                TI.Parameters.AddWithValue("@ISCLOSESAVE", GetCellsValue(WS, 1, "ISCLOSESAVE"))
                TI.Parameters.AddWithValue("@ISENTERTAB", GetCellsValue(WS, 1, "ISENTERTAB"))
                TI.Parameters.AddWithValue("@ISPOSITIONRECOVERY", GetCellsValue(WS, 1, "ISPOSITIONRECOVERY"))
                TI.Parameters.AddWithValue("@ISHYNOTMSG", GetCellsValue(WS, 1, "ISHYNOTMSG"))
                CmdB.Transaction.Add(TI)
                WS = WV.ActiveWorkbook.Worksheets("KB_Purview")
                TI = New TransactionItem
                TI.CommandType = DbCommandType.Text
                ' Only the first data row of KB_Purview is inserted, tied to the new RID.
                TI.CommandText = "INSERT INTO SYS_PURVIEW(UUID,RID,REPORTADD,REPORTVIEW,REPORTEDIT,REPORTDEL,REPORTOUT,REPORTPRINT,BATCHEXPORT,BULKIMPORT,CUSTOMVIEW,REPORTISLOCK,REPORTUNLOCK,TYPE) VALUES(@UUID,@RID,@REPORTADD,@REPORTVIEW,@REPORTEDIT,@REPORTDEL,@REPORTOUT,@REPORTPRINT,@BATCHEXPORT,@BULKIMPORT,@CUSTOMVIEW,@REPORTISLOCK,@REPORTUNLOCK,@TYPE)"
                TI.Parameters.AddWithValue("@UUID", GetCellsValue(WS, 1, "UUID"))
                TI.Parameters.AddWithValue("@RID", RID)
                TI.Parameters.AddWithValue("@REPORTADD", GetCellsValue(WS, 1, "REPORTADD"))
                TI.Parameters.AddWithValue("@REPORTVIEW", GetCellsValue(WS, 1, "REPORTVIEW"))
                TI.Parameters.AddWithValue("@REPORTEDIT", GetCellsValue(WS, 1, "REPORTEDIT"))
                TI.Parameters.AddWithValue("@REPORTDEL", GetCellsValue(WS, 1, "REPORTDEL"))
                TI.Parameters.AddWithValue("@REPORTOUT", GetCellsValue(WS, 1, "REPORTOUT"))
                TI.Parameters.AddWithValue("@REPORTPRINT", GetCellsValue(WS, 1, "REPORTPRINT"))
                TI.Parameters.AddWithValue("@BATCHEXPORT", GetCellsValue(WS, 1, "BATCHEXPORT"))
                TI.Parameters.AddWithValue("@BULKIMPORT", GetCellsValue(WS, 1, "BULKIMPORT"))
                TI.Parameters.AddWithValue("@CUSTOMVIEW", GetCellsValue(WS, 1, "CUSTOMVIEW"))
                TI.Parameters.AddWithValue("@REPORTISLOCK", GetCellsValue(WS, 1, "REPORTISLOCK"))
                TI.Parameters.AddWithValue("@REPORTUNLOCK", GetCellsValue(WS, 1, "REPORTUNLOCK"))
                TI.Parameters.AddWithValue("@TYPE", GetCellsValue(WS, 1, "TYPE"))
                CmdB.Transaction.Add(TI)

                '******************
                '表结构
                '******************
                WS = WV.ActiveWorkbook.Worksheets("KB_Table")
                ' Each exported table gets a new TID and its name from TFIDS. The old id (column
                ' A) and old name (column C) are stored in OLDTID and OLDTNN, so the link lookup
                ' at the start of this method can match a later import made against the old table.
                For Index As Integer = 1 To ItemCount
                    Dim TID As String = Guid.NewGuid().ToString()
                    Dim OTID = WS.Cells(Index, 0).Text()
                    Dim OTNN = WS.Cells(Index, 2).Text()
                    TI = New TransactionItem
                    TI.CommandType = DbCommandType.Text
                    TI.CommandText = "INSERT INTO SYS_TABLE(TID,RID,TABLENAME,TABLEALIAS,TABLESHEET,AREAADDRESS,TABLETYPE,SEQ,MERGEAREA,CUSTOMWHERE,FROZENCOLUMN,ISNOTSAVE,ISHIDE,CUSTOMORDERBY,CUSTOMTAG,ISCONST,KEYTIPS,NOTRC,ISSUM,APPFROZENCOLUMN,OLDTID,OLDTNN,OLDTNA) VALUES(@TID,@RID,@TABLENAME,@TABLEALIAS,@TABLESHEET,@AREAADDRESS,@TABLETYPE,@SEQ,@MERGEAREA,@CUSTOMWHERE,@FROZENCOLUMN,@ISNOTSAVE,@ISHIDE,@CUSTOMORDERBY,@CUSTOMTAG,@ISCONST,@KEYTIPS,@NOTRC,@ISSUM,@APPFROZENCOLUMN,@OLDTID,@OLDTNN,@OLDTNA)"
                    TI.Parameters.AddWithValue("@TID", TID)
                    TI.Parameters.AddWithValue("@RID", RID)
                    TI.Parameters.AddWithValue("@TABLENAME", TFIDS(Index - 1))
                    ' The new alias is the template name plus the part of the old alias from its
                    ' first "_" on. With old alias "旧模板_明细表2" and TNAME "新模板", InStr gives 4 and
                    ' Mid(XX, 4, 5) gives "_明细表2", so the result is "新模板_明细表2". Without "_", the
                    ' main table (column G = "1") gets TNAME + "_主表", and the others get TNAME +
                    ' "_明细表" + the row number.
                    Dim XX As String = WS.Cells(Index, 3).Text()
                    Dim TACS As Integer = InStr(XX, "_")
                    Dim TACL As Integer = XX.Length
                    Dim XX1 As String
                    If TACS <> 0 Then
                        XX1 = TNAME + Mid(XX, TACS, TACL - TACS + 1)
                    Else
                        If WS.Cells(Index, 6).Text = "1" Then
                            XX1 = TNAME + "_主表"
                        Else
                            XX1 = TNAME + "_明细表" + Index.ToString()
                        End If
                    End If
                    If WS.Cells(Index, 6).Text = "1" Then
                        TI.Parameters.AddWithValue("@TABLEALIAS", XX1)
                    Else
                        TI.Parameters.AddWithValue("@TABLEALIAS", XX1)
                        ' For a detail table, a workbook name equal to its old table name is
                        ' recreated under the new name with the same RefersTo, and the old name is
                        ' deleted, so ranges in the template follow the renamed table. Main tables
                        ' keep their names.
                        If WV.ActiveWorkbook.Names(OTNN) IsNot Nothing Then
                            Dim N As IName = WV.ActiveWorkbook.Names(OTNN)
                            WV.ActiveWorkbook.Names.Add(TFIDS(Index - 1), N.RefersTo)
                            WV.ActiveWorkbook.Names(OTNN).Delete()
                        End If
                    End If
                    TI.Parameters.AddWithValue("@OLDTID", OTID)
                    TI.Parameters.AddWithValue("@OLDTNN", OTNN)
                    TI.Parameters.AddWithValue("@OLDTNA", GetCellsValue(WS, Index, "TABLEALIAS"))
                    TI.Parameters.AddWithValue("@TABLESHEET", GetCellsValue(WS, Index, "TABLESHEET"))
                    TI.Parameters.AddWithValue("@AREAADDRESS", GetCellsValue(WS, Index, "AREAADDRESS"))
                    TI.Parameters.AddWithValue("@TABLETYPE", GetCellsValue(WS, Index, "TABLETYPE"))
                    TI.Parameters.AddWithValue("@SEQ", GetCellsValue(WS, Index, "SEQ"))
                    TI.Parameters.AddWithValue("@MERGEAREA", GetCellsValue(WS, Index, "MERGEAREA"))
                    TI.Parameters.AddWithValue("@CUSTOMWHERE", GetCellsValue(WS, Index, "CUSTOMWHERE"))
                    TI.Parameters.AddWithValue("@FROZENCOLUMN", GetCellsValue(WS, Index, "FROZENCOLUMN"))
                    TI.Parameters.AddWithValue("@ISNOTSAVE", GetCellsValue(WS, Index, "ISNOTSAVE"))
                    TI.Parameters.AddWithValue("@ISHIDE", GetCellsValue(WS, Index, "ISHIDE"))
                    TI.Parameters.AddWithValue("@CUSTOMORDERBY", GetCellsValue(WS, Index, "CUSTOMORDERBY"))
                    TI.Parameters.AddWithValue("@CUSTOMTAG", GetCellsValue(WS, Index, "CUSTOMTAG"))
                    TI.Parameters.AddWithValue("@ISCONST", GetCellsValue(WS, Index, "ISCONST"))
                    TI.Parameters.AddWithValue("@KEYTIPS", GetCellsValue(WS, Index, "KEYTIPS"))
                    TI.Parameters.AddWithValue("@NOTRC", GetCellsValue(WS, Index, "NOTRC"))
                    TI.Parameters.AddWithValue("@ISSUM", GetCellsValue(WS, Index, "ISSUM"))
                    TI.Parameters.AddWithValue("@APPFROZENCOLUMN", GetCellsValue(WS, Index, "APPFROZENCOLUMN"))
                    CmdB.Transaction.Add(TI)
                    '字段结构的TID、TNN
                    For Index1 As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Field").UsedRange.RowCount - 1
                        If GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Field"), Index1, "TID") = OTID Then
                            SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Field"), Index1, "TID", TID)
                            WV.ActiveWorkbook.Worksheets("KB_Field").Cells(Index1, 40).Value = TFIDS(Index - 1)
                        End If
                    Next
                    For Index1 As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula").UsedRange.RowCount - 1
                        If GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula"), Index1, "FILLTABLE") = OTNN Then
                            SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula"), Index1, "FILLTABLE", TFIDS(Index - 1))
                        End If
                        SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula"), Index1, "FORMULACONTENT", Replace(GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula"), Index1, "FORMULACONTENT"), "[" + OTNN + "]", "[" + TFIDS(Index - 1) + "]"))
                        SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula"), Index1, "FORMULAWHERE", Replace(GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula"), Index1, "FORMULAWHERE"), "[" + OTNN + "]", "[" + TFIDS(Index - 1) + "]"))
                    Next
                    For Index1 As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_Fill").UsedRange.RowCount - 1
                        SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Fill"), Index1, "SOURCEALIAS", Replace(GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Fill"), Index1, "SOURCEALIAS"), "[" + GetCellsValue(WS, Index, "TABLEALIAS") + "]", "[" + XX1 + "]"))
                    Next
                    ' Main tables start with MainTableColumns, and detail tables start with only
                    ' ID and SEQ, the two columns InputData writes for each detail row. Field
                    ' columns are added by ALTER TABLE below.
                    If WS.Cells(Index, 6).Text = "1" Then
                        TI = New TransactionItem
                        TI.CommandText = "CREATE TABLE " + TFIDS(Index - 1) + " (" + MainTableColumns + ")"
                        TI.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(TI)
                    Else
                        TI = New TransactionItem
                        TI.CommandText = "CREATE TABLE " + TFIDS(Index - 1) + " (ID VARCHAR(50),SEQ INT)"
                        TI.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(TI)
                    End If
                Next

                '********************
                '更新字段结构
                '********************
                WS = WV.ActiveWorkbook.Worksheets("KB_Field")
                ' One SYS_FIELD row is inserted per KB_Field row, with values looked up by header.
                ' A field whose TID matched no table keeps column AO empty and fails IsSqlName,
                ' which throws and aborts the whole import before Execute.
                For Index = 1 To WS.UsedRange.RowCount - 1
                    Dim FID As String = Guid.NewGuid().ToString()
                    TI = New TransactionItem
                    TI.CommandType = DbCommandType.Text
                    TI.CommandText = "INSERT INTO SYS_FIELD(FID,TID,FIELDNAME,FIELDALIAS,FIELDSHEET,FIELDADDRESS,FIELDLENGTH,FIELDDECIMAL,DATATYPE,ISKEY,ISREQUIRED,ISEDIT,ISHIDE,REQUIREDMSG,SEQ,HYPERLINK,ISVIEWDATE,ISVIEWTIME,FIELDFORMULA,ISDATE,ISTIME,ISNOTDATA,ISTHE,IMAGEW,IMAGEH,ISFC,FIELDFORMAT,ISBOOL,ISAPP,ISNOTCLEAR,DIMID,FIELDXY,ISCLIP,FPSIZE,FPSUFFIX,ISHIDEAPP) VALUES(@FID,@TID,@FIELDNAME,@FIELDALIAS,@FIELDSHEET,@FIELDADDRESS,@FIELDLENGTH,@FIELDDECIMAL,@DATATYPE,@ISKEY,@ISREQUIRED,@ISEDIT,@ISHIDE,@REQUIREDMSG,@SEQ,@HYPERLINK,@ISVIEWDATE,@ISVIEWTIME,@FIELDFORMULA,@ISDATE,@ISTIME,@ISNOTDATA,@ISTHE,@IMAGEW,@IMAGEH,@ISFC,@FIELDFORMAT,@ISBOOL,@ISAPP,@ISNOTCLEAR,@DIMID,@FIELDXY,@ISCLIP,@FPSIZE,@FPSUFFIX,@ISHIDEAPP)"
                    TI.Parameters.AddWithValue("@FID", FID)
                    TI.Parameters.AddWithValue("@TID", GetCellsValue(WS, Index, "TID"))
                    TI.Parameters.AddWithValue("@FIELDNAME", GetCellsValue(WS, Index, "FIELDNAME"))
                    TI.Parameters.AddWithValue("@FIELDALIAS", GetCellsValue(WS, Index, "FIELDALIAS"))
                    TI.Parameters.AddWithValue("@FIELDSHEET", GetCellsValue(WS, Index, "FIELDSHEET"))
                    TI.Parameters.AddWithValue("@FIELDADDRESS", GetCellsValue(WS, Index, "FIELDADDRESS"))
                    TI.Parameters.AddWithValue("@FIELDLENGTH", GetCellsValue(WS, Index, "FIELDLENGTH"))
                    TI.Parameters.AddWithValue("@FIELDDECIMAL", GetCellsValue(WS, Index, "FIELDDECIMAL"))
                    TI.Parameters.AddWithValue("@DATATYPE", GetCellsValue(WS, Index, "DATATYPE"))
                    TI.Parameters.AddWithValue("@ISKEY", GetCellsValue(WS, Index, "ISKEY"))
                    TI.Parameters.AddWithValue("@ISREQUIRED", GetCellsValue(WS, Index, "ISREQUIRED"))
                    TI.Parameters.AddWithValue("@ISEDIT", GetCellsValue(WS, Index, "ISEDIT"))
                    TI.Parameters.AddWithValue("@ISHIDE", GetCellsValue(WS, Index, "ISHIDE"))
                    TI.Parameters.AddWithValue("@REQUIREDMSG", GetCellsValue(WS, Index, "REQUIREDMSG"))
                    TI.Parameters.AddWithValue("@SEQ", GetCellsValue(WS, Index, "SEQ"))
                    TI.Parameters.AddWithValue("@HYPERLINK", GetCellsValue(WS, Index, "HYPERLINK"))
                    TI.Parameters.AddWithValue("@ISVIEWDATE", GetCellsValue(WS, Index, "ISVIEWDATE"))
                    TI.Parameters.AddWithValue("@ISVIEWTIME", GetCellsValue(WS, Index, "ISVIEWTIME"))
                    TI.Parameters.AddWithValue("@FIELDFORMULA", GetCellsValue(WS, Index, "FIELDFORMULA"))
                    TI.Parameters.AddWithValue("@ISDATE", GetCellsValue(WS, Index, "ISDATE"))
                    TI.Parameters.AddWithValue("@ISTIME", GetCellsValue(WS, Index, "ISTIME"))
                    TI.Parameters.AddWithValue("@ISNOTDATA", GetCellsValue(WS, Index, "ISNOTDATA"))
                    TI.Parameters.AddWithValue("@ISTHE", GetCellsValue(WS, Index, "ISTHE"))
                    TI.Parameters.AddWithValue("@IMAGEW", GetCellsValue(WS, Index, "IMAGEW"))
                    TI.Parameters.AddWithValue("@IMAGEH", GetCellsValue(WS, Index, "IMAGEH"))
                    TI.Parameters.AddWithValue("@ISFC", GetCellsValue(WS, Index, "ISFC"))
                    TI.Parameters.AddWithValue("@FIELDFORMAT", GetCellsValue(WS, Index, "FIELDFORMAT"))
                    TI.Parameters.AddWithValue("@ISBOOL", GetCellsValue(WS, Index, "ISBOOL"))
                    TI.Parameters.AddWithValue("@ISAPP", GetCellsValue(WS, Index, "ISAPP"))
                    TI.Parameters.AddWithValue("@ISNOTCLEAR", GetCellsValue(WS, Index, "ISNOTCLEAR"))
                    TI.Parameters.AddWithValue("@DIMID", GetCellsValue(WS, Index, "DIMID"))
                    TI.Parameters.AddWithValue("@FIELDXY", GetCellsValue(WS, Index, "FIELDXY"))
                    TI.Parameters.AddWithValue("@ISCLIP", GetCellsValue(WS, Index, "ISCLIP"))
                    TI.Parameters.AddWithValue("@FPSIZE", GetCellsValue(WS, Index, "FPSIZE"))
                    TI.Parameters.AddWithValue("@FPSUFFIX", GetCellsValue(WS, Index, "FPSUFFIX"))
                    TI.Parameters.AddWithValue("@ISHIDEAPP", GetCellsValue(WS, Index, "ISHIDEAPP"))
                    CmdB.Transaction.Add(TI)
                    Dim Str1 As String = ""
                    ' The SQL type comes from columns I (type name), G (length) and H (decimals),
                    ' read by fixed position unlike the header lookups above, so the KB_Field
                    ' column order must stay as exported. For example, 小数型 with 18 and 2 gives "
                    ' NUMERIC(18, 2)". A length that is not an integer makes Integer.Parse throw.
                    ' An unknown type name leaves Str1 empty.
                    If WS.Cells(Index, 8).Text = "文本型" Then
                        Str1 = " VARCHAR(" + Integer.Parse(WS.Cells(Index, 6).Text).ToString() + ")"
                    ElseIf WS.Cells(Index, 8).Text = "整数型" Then
                        Str1 = " NUMERIC(" + Integer.Parse(WS.Cells(Index, 6).Text).ToString() + ", " + Integer.Parse(WS.Cells(Index, 7).Text).ToString() + ")"
                    ElseIf WS.Cells(Index, 8).Text = "小数型" Then
                        Str1 = " NUMERIC(" + Integer.Parse(WS.Cells(Index, 6).Text).ToString() + ", " + Integer.Parse(WS.Cells(Index, 7).Text).ToString() + ")"
                    ElseIf WS.Cells(Index, 8).Text = "日期型" Then
                        Str1 = " DATETIME"
                    ElseIf WS.Cells(Index, 8).Text = "图片型" Then
                        Str1 = " IMAGE"
                    ElseIf WS.Cells(Index, 8).Text = "备注型" Then
                        Str1 = " VARCHAR(" + Integer.Parse(WS.Cells(Index, 6).Text).ToString() + ")"
                    ElseIf WS.Cells(Index, 8).Text = "附件型" Then
                        Str1 = " VARCHAR(255)"
                    ElseIf WS.Cells(Index, 8).Text = "附件图片型" Then
                        Str1 = " VARCHAR(255)"
                    End If
                    Dim TN As String = WS.Cells(Index, 40).Text
                    Dim FN As String = WS.Cells(Index, 2).Text
                    ' Table and field names are pasted into the DDL, so they must consist only of
                    ' letters, digits and underscores; the table name comes from column AO and the
                    ' field name from column C.
                    If Not IsSqlName(TN) OrElse Not IsSqlName(FN) Then
                        Throw New ArgumentException("字段结构中的表名或字段名无效：" + TN + "." + FN)
                    End If
                    TI = New TransactionItem
                    TI.CommandText = "ALTER TABLE " + TN + " ADD " + FN + " " + Str1
                    TI.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(TI)
                    ' When column J is "TRUE" and column W is "FALSE", the field becomes part of
                    ' its table's primary key. It is made NOT NULL at once, and its name joins one
                    ' constraint statement per table. The first key field of table T gives
                    ' "...PK_T PRIMARY KEY(F1)"; a second one replaces the closing bracket, giving
                    ' "PRIMARY KEY(F1,F2)".
                    If WS.Cells(Index, 9).Text = "TRUE" And WS.Cells(Index, 22).Text = "FALSE" Then
                        TI = New TransactionItem
                        TI.CommandText = "ALTER TABLE " + TN + " ALTER COLUMN " + FN + Str1 + " NOT NULL"
                        TI.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(TI)
                        If Not ConstKey.Contains(TN) Then
                            ConstKey.Add("ALTER TABLE " + TN + " ADD CONSTRAINT PK_" + TN + " PRIMARY KEY(" + FN + ")", TN)
                        Else
                            Dim v1 As String
                            v1 = ConstKey.Item(TN)
                            v1 = Replace(v1, ")", "," + FN + ")")
                            ConstKey.Remove(TN)
                            ConstKey.Add(v1, TN)
                        End If
                    End If
                Next
                ' The constraints are queued after all the ALTER TABLE ADD statements, so every
                ' key column exists when they run.
                For Index = 1 To ConstKey.Count
                    TI = New TransactionItem
                    TI.CommandText = ConstKey.Item(Index)
                    TI.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(TI)
                Next
                '******************
                '表单公式结构
                '******************
                WS = WV.ActiveWorkbook.Worksheets("KB_Formula")
                ' Each formula gets a new FID. Its old id (column A) is replaced by the new one in
                ' KB_Formula_Fill, KB_Formula_Table, KB_Formula_List and KB_Formula_Tree, so the
                ' later inserts link to the new formula.
                For Index = 1 To WS.UsedRange.RowCount - 1
                    Dim NFID As String = Guid.NewGuid().ToString()
                    Dim FORMULAID As String = WS.Cells(Index, 0).Text
                    TI = New TransactionItem
                    TI.CommandType = DbCommandType.Text
                    TI.CommandText = "INSERT INTO SYS_FORMULA(FID,RID,SEQ,FORMULANAME,ISENABLE,FORMULATYPE,FORMULACONTENT,FORMULAWHERE,FILLTABLE,EXECADD,EXECEDIT,EXECVIEW,EXECCHANGE,EXECMANAGE,EXECSAVE,EXECDEL,DELETEROW,BUTTON,ISCLEARALL,ISCLEARFILL,ISSHARE,EXECSAVETYPE,ISDISTINCT,WHERESITE,ISFILLDETAIL,ISSQL,FORMULAREMARK,ISFLOW,FLOWNODES,COLUMNSORT,ISPROCEDURE,ISTOP,ISGROUP,ISCOLSUM,ISROWSUM,ISMS,LISTWC,EXECSUBMIT,ISTEMPTABLE,ISCLEARMATCH,ISSINGLE,ISPREVIEW,ISUL,VC,VM,VN,EXECBACK) VALUES(@FID,@RID,@SEQ,@FORMULANAME,@ISENABLE,@FORMULATYPE,@FORMULACONTENT,@FORMULAWHERE,@FILLTABLE,@EXECADD,@EXECEDIT,@EXECVIEW,@EXECCHANGE,@EXECMANAGE,@EXECSAVE,@EXECDEL,@DELETEROW,@BUTTON,@ISCLEARALL,@ISCLEARFILL,@ISSHARE,@EXECSAVETYPE,@ISDISTINCT,@WHERESITE,@ISFILLDETAIL,@ISSQL,@FORMULAREMARK,@ISFLOW,@FLOWNODES,@COLUMNSORT,@ISPROCEDURE,@ISTOP,@ISGROUP,@ISCOLSUM,@ISROWSUM,@ISMS,@LISTWC,@EXECSUBMIT,@ISTEMPTABLE,@ISCLEARMATCH,@ISSINGLE,@ISPREVIEW,@ISUL,@VC,@VM,@VN,@EXECBACK)"
                    TI.Parameters.AddWithValue("@FID", NFID)
                    TI.Parameters.AddWithValue("@RID", RID)
                    TI.Parameters.AddWithValue("@SEQ", GetCellsValue(WS, Index, "SEQ"))
                    TI.Parameters.AddWithValue("@FORMULANAME", GetCellsValue(WS, Index, "FORMULANAME"))
                    TI.Parameters.AddWithValue("@FORMULATYPE", GetCellsValue(WS, Index, "FORMULATYPE"))
                    TI.Parameters.AddWithValue("@FORMULACONTENT", GetCellsValue(WS, Index, "FORMULACONTENT"))
                    TI.Parameters.AddWithValue("@FORMULAWHERE", GetCellsValue(WS, Index, "FORMULAWHERE"))
                    TI.Parameters.AddWithValue("@FILLTABLE", GetCellsValue(WS, Index, "FILLTABLE"))
                    TI.Parameters.AddWithValue("@EXECADD", GetCellsValue(WS, Index, "EXECADD"))
                    TI.Parameters.AddWithValue("@EXECEDIT", GetCellsValue(WS, Index, "EXECEDIT"))
                    TI.Parameters.AddWithValue("@EXECVIEW", GetCellsValue(WS, Index, "EXECVIEW"))
                    TI.Parameters.AddWithValue("@EXECCHANGE", GetCellsValue(WS, Index, "EXECCHANGE"))
                    TI.Parameters.AddWithValue("@EXECMANAGE", GetCellsValue(WS, Index, "EXECMANAGE"))
                    TI.Parameters.AddWithValue("@EXECSAVE", GetCellsValue(WS, Index, "EXECSAVE"))
                    TI.Parameters.AddWithValue("@EXECDEL", GetCellsValue(WS, Index, "EXECDEL"))
                    TI.Parameters.AddWithValue("@DELETEROW", GetCellsValue(WS, Index, "DELETEROW"))
                    TI.Parameters.AddWithValue("@BUTTON", GetCellsValue(WS, Index, "BUTTON"))
                    TI.Parameters.AddWithValue("@ISCLEARALL", GetCellsValue(WS, Index, "ISCLEARALL"))
                    TI.Parameters.AddWithValue("@ISCLEARFILL", GetCellsValue(WS, Index, "ISCLEARFILL"))
                    TI.Parameters.AddWithValue("@ISSHARE", GetCellsValue(WS, Index, "ISSHARE"))
                    TI.Parameters.AddWithValue("@EXECSAVETYPE", GetCellsValue(WS, Index, "EXECSAVETYPE"))
                    TI.Parameters.AddWithValue("@ISDISTINCT", GetCellsValue(WS, Index, "ISDISTINCT"))
                    TI.Parameters.AddWithValue("@WHERESITE", GetCellsValue(WS, Index, "WHERESITE"))
                    TI.Parameters.AddWithValue("@ISFILLDETAIL", GetCellsValue(WS, Index, "ISFILLDETAIL"))
                    TI.Parameters.AddWithValue("@ISSQL", GetCellsValue(WS, Index, "ISSQL"))
                    TI.Parameters.AddWithValue("@FORMULAREMARK", GetCellsValue(WS, Index, "FORMULAREMARK"))
                    TI.Parameters.AddWithValue("@ISFLOW", GetCellsValue(WS, Index, "ISFLOW"))
                    TI.Parameters.AddWithValue("@FLOWNODES", GetCellsValue(WS, Index, "FLOWNODES"))
                    TI.Parameters.AddWithValue("@COLUMNSORT", GetCellsValue(WS, Index, "COLUMNSORT"))
                    TI.Parameters.AddWithValue("@ISPROCEDURE", GetCellsValue(WS, Index, "ISPROCEDURE"))
                    TI.Parameters.AddWithValue("@ISTOP", GetCellsValue(WS, Index, "ISTOP"))
                    TI.Parameters.AddWithValue("@ISGROUP", GetCellsValue(WS, Index, "ISGROUP"))
                    TI.Parameters.AddWithValue("@ISCOLSUM", GetCellsValue(WS, Index, "ISCOLSUM"))
                    TI.Parameters.AddWithValue("@ISROWSUM", GetCellsValue(WS, Index, "ISROWSUM"))
                    TI.Parameters.AddWithValue("@ISMS", GetCellsValue(WS, Index, "ISMS"))
                    TI.Parameters.AddWithValue("@LISTWC", GetCellsValue(WS, Index, "LISTWC"))
                    TI.Parameters.AddWithValue("@EXECSUBMIT", GetCellsValue(WS, Index, "EXECSUBMIT"))
                    TI.Parameters.AddWithValue("@ISTEMPTABLE", GetCellsValue(WS, Index, "ISTEMPTABLE"))
                    TI.Parameters.AddWithValue("@ISCLEARMATCH", GetCellsValue(WS, Index, "ISCLEARMATCH"))
                    TI.Parameters.AddWithValue("@ISSINGLE", GetCellsValue(WS, Index, "ISSINGLE"))
                    TI.Parameters.AddWithValue("@ISPREVIEW", GetCellsValue(WS, Index, "ISPREVIEW"))
                    TI.Parameters.AddWithValue("@ISUL", GetCellsValue(WS, Index, "ISUL"))
                    TI.Parameters.AddWithValue("@VC", GetCellsValue(WS, Index, "VC"))
                    TI.Parameters.AddWithValue("@VM", GetCellsValue(WS, Index, "VM"))
                    TI.Parameters.AddWithValue("@VN", GetCellsValue(WS, Index, "VN"))
                    TI.Parameters.AddWithValue("@EXECBACK", GetCellsValue(WS, Index, "EXECBACK"))
                    For Index1 As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_Fill").UsedRange.RowCount - 1
                        If GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Fill"), Index1, "FID") = FORMULAID Then
                            SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Fill"), Index1, "FID", NFID)
                        End If
                    Next
                    If WV.ActiveWorkbook.Worksheets("KB_Formula_Table") IsNot Nothing Then
                        For Index1 As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_Table").UsedRange.RowCount - 1
                            ' A link marked YES disables its formula by setting ISENABLE to FALSE
                            ' in KB_Formula. This runs before the same row's FID is rewritten
                            ' below, while it still matches the old id. @ISENABLE is added only
                            ' after this loop, so the current formula is inserted already
                            ' disabled.
                            If GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Table"), Index1, "忽略") = "YES" Then
                                For Index2 As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula").UsedRange.RowCount - 1
                                    If GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula"), Index2, "FID") = GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Table"), Index1, "FID") Then
                                        SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula"), Index2, "ISENABLE", "FALSE")
                                        Exit For
                                    End If
                                Next
                            End If
                            If GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Table"), Index1, "FID") = FORMULAID Then
                                SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Table"), Index1, "FID", NFID)
                            End If
                        Next
                    End If
                    TI.Parameters.AddWithValue("@ISENABLE", GetCellsValue(WS, Index, "ISENABLE"))
                    CmdB.Transaction.Add(TI)
                    If WV.ActiveWorkbook.Worksheets("KB_Formula_List") IsNot Nothing Then
                        For Index1 As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_List").UsedRange.RowCount - 1
                            If GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_List"), Index1, "FID") = FORMULAID Then
                                SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_List"), Index1, "FID", NFID)
                            End If
                        Next
                    End If
                    If WV.ActiveWorkbook.Worksheets("KB_Formula_Tree") IsNot Nothing Then
                        For Index1 As Integer = 1 To WV.ActiveWorkbook.Worksheets("KB_Formula_Tree").UsedRange.RowCount - 1
                            If GetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Tree"), Index1, "FID") = FORMULAID Then
                                SetCellsValue(WV.ActiveWorkbook.Worksheets("KB_Formula_Tree"), Index1, "FID", NFID)
                            End If
                        Next
                    End If
                Next

                ' These inserts read FIDs that the formula loop has already rewritten, so each
                ' fill row points at its new formula.
                WS = WV.ActiveWorkbook.Worksheets("KB_Formula_Fill")
                For Index = 1 To WS.UsedRange.RowCount - 1
                    TI = New TransactionItem
                    TI.CommandType = DbCommandType.Text
                    TI.CommandText = "INSERT INTO SYS_FORMULA_FILL(RID,FID,SOURCEALIAS,FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY) VALUES(@RID,@FID,@SOURCEALIAS,@FILLTYPE,@FILLFIELD,@FILLALIAS,@ISLOCK,@ORDERBY)"
                    TI.Parameters.AddWithValue("@RID", RID)
                    TI.Parameters.AddWithValue("@FID", GetCellsValue(WS, Index, "FID"))
                    TI.Parameters.AddWithValue("@SOURCEALIAS", GetCellsValue(WS, Index, "SOURCEALIAS"))
                    TI.Parameters.AddWithValue("@FILLTYPE", GetCellsValue(WS, Index, "FILLTYPE"))
                    TI.Parameters.AddWithValue("@FILLFIELD", GetCellsValue(WS, Index, "FILLFIELD"))
                    TI.Parameters.AddWithValue("@FILLALIAS", GetCellsValue(WS, Index, "FILLALIAS"))
                    TI.Parameters.AddWithValue("@ISLOCK", GetCellsValue(WS, Index, "ISLOCK"))
                    TI.Parameters.AddWithValue("@ORDERBY", GetCellsValue(WS, Index, "ORDERBY"))
                    CmdB.Transaction.Add(TI)
                Next

                If WV.ActiveWorkbook.Worksheets("KB_Formula_Table") IsNot Nothing Then
                    WS = WV.ActiveWorkbook.Worksheets("KB_Formula_Table")
                    For Index = 1 To WS.UsedRange.RowCount - 1
                        TI = New TransactionItem
                        TI.CommandType = DbCommandType.Text
                        TI.CommandText = "INSERT INTO SYS_FORMULA_TABLE(FID,TABLEALIAS,TABLENAME) VALUES(@FID,@TABLEALIAS,@TABLENAME)"
                        TI.Parameters.AddWithValue("@FID", GetCellsValue(WS, Index, "FID"))
                        TI.Parameters.AddWithValue("@TABLEALIAS", GetCellsValue(WS, Index, "TABLEALIAS"))
                        TI.Parameters.AddWithValue("@TABLENAME", GetCellsValue(WS, Index, "TABLENAME"))
                        CmdB.Transaction.Add(TI)
                    Next
                End If
                If WV.ActiveWorkbook.Worksheets("KB_Formula_List") IsNot Nothing Then
                    WS = WV.ActiveWorkbook.Worksheets("KB_Formula_List")
                    For Index = 1 To WS.UsedRange.RowCount - 1
                        TI = New TransactionItem
                        TI.CommandType = DbCommandType.Text
                        TI.CommandText = "INSERT INTO SYS_FORMULA_LIST(RID,FID,SOURCE,SOURCEALIAS,ORDERBY,FILLFIELD,CHAGEFIELD,HIDEFIELD,DEFAULTRETURN,ISBOOL,ISIMAGE,FIELDFORMAT) VALUES(@RID,@FID,@SOURCE,@SOURCEALIAS,@ORDERBY,@FILLFIELD,@CHAGEFIELD,@HIDEFIELD,@DEFAULTRETURN,@ISBOOL,@ISIMAGE,@FIELDFORMAT)"
                        TI.Parameters.AddWithValue("@RID", RID)
                        TI.Parameters.AddWithValue("@FID", GetCellsValue(WS, Index, "FID"))
                        TI.Parameters.AddWithValue("@SOURCE", GetCellsValue(WS, Index, "SOURCE"))
                        TI.Parameters.AddWithValue("@SOURCEALIAS", GetCellsValue(WS, Index, "SOURCEALIAS"))
                        TI.Parameters.AddWithValue("@ORDERBY", GetCellsValue(WS, Index, "ORDERBY"))
                        TI.Parameters.AddWithValue("@FILLFIELD", GetCellsValue(WS, Index, "FILLFIELD"))
                        TI.Parameters.AddWithValue("@CHAGEFIELD", GetCellsValue(WS, Index, "CHAGEFIELD"))
                        TI.Parameters.AddWithValue("@HIDEFIELD", GetCellsValue(WS, Index, "HIDEFIELD"))
                        TI.Parameters.AddWithValue("@DEFAULTRETURN", GetCellsValue(WS, Index, "DEFAULTRETURN"))
                        TI.Parameters.AddWithValue("@ISBOOL", GetCellsValue(WS, Index, "ISBOOL"))
                        TI.Parameters.AddWithValue("@ISIMAGE", GetCellsValue(WS, Index, "ISIMAGE"))
                        TI.Parameters.AddWithValue("@FIELDFORMAT", GetCellsValue(WS, Index, "FIELDFORMAT"))
                        CmdB.Transaction.Add(TI)
                    Next
                End If
                If WV.ActiveWorkbook.Worksheets("KB_Formula_Tree") IsNot Nothing Then
                    WS = WV.ActiveWorkbook.Worksheets("KB_Formula_Tree")
                    For Index = 1 To WS.UsedRange.RowCount - 1
                        TI = New TransactionItem
                        TI.CommandType = DbCommandType.Text
                        TI.CommandText = "INSERT INTO SYS_FORMULA_LIST_TREE(FID,SOFIELD,SAFIELD,OBFIELD,AD,SEQ) VALUES(@FID,@SOFIELD,@SAFIELD,@OBFIELD,@AD,@SEQ)"
                        TI.Parameters.AddWithValue("@FID", GetCellsValue(WS, Index, "FID"))
                        TI.Parameters.AddWithValue("@SOFIELD", GetCellsValue(WS, Index, "SOFIELD"))
                        TI.Parameters.AddWithValue("@SAFIELD", GetCellsValue(WS, Index, "SAFIELD"))
                        TI.Parameters.AddWithValue("@OBFIELD", GetCellsValue(WS, Index, "OBFIELD"))
                        TI.Parameters.AddWithValue("@AD", GetCellsValue(WS, Index, "AD"))
                        TI.Parameters.AddWithValue("@SEQ", GetCellsValue(WS, Index, "SEQ"))
                        CmdB.Transaction.Add(TI)
                    Next
                End If

                '自动编号
                WS = WV.ActiveWorkbook.Worksheets("KB_AutoID")
                ' An auto-number definition is inserted only when no SYS_AUTOID row has the same
                ' NAME, so existing counters are kept, and new ones start with IDMAX 1.
                For Index = 1 To WS.UsedRange.RowCount - 1
                    Dim AD As String = Guid.NewGuid().ToString()
                    TI = New TransactionItem
                    TI.CommandType = DbCommandType.Text
                    TI.CommandText = "INSERT INTO SYS_AUTOID(AID,NAME,IDSET,IDDATE,IDLEN,IDMAX,ISSAVE,ISAGAIN,ENDDATE,ADDUID)" &
                         "SELECT @AID,@NAME,@IDSET,@IDDATE,@IDLEN,1,@ISSAVE,@ISAGAIN,'',@ADDUID FROM T_0 " &
                       "WHERE NOT EXISTS (SELECT NAME FROM SYS_AUTOID WHERE NAME=@NAME) "
                    TI.Parameters.AddWithValue("@AID", AD)
                    TI.Parameters.AddWithValue("@NAME", GetCellsValue(WS, Index, "NAME"))
                    TI.Parameters.AddWithValue("@IDSET", GetCellsValue(WS, Index, "IDSET"))
                    TI.Parameters.AddWithValue("@IDDATE", GetCellsValue(WS, Index, "IDDATE"))
                    TI.Parameters.AddWithValue("@IDLEN", GetCellsValue(WS, Index, "IDLEN"))
                    TI.Parameters.AddWithValue("@ISSAVE", GetCellsValue(WS, Index, "ISSAVE"))
                    TI.Parameters.AddWithValue("@ISAGAIN", GetCellsValue(WS, Index, "ISAGAIN"))
                    TI.Parameters.AddWithValue("@ADDUID", UUID)
                    CmdB.Transaction.Add(TI)
                Next
                '工作流
                WS = WV.ActiveWorkbook.Worksheets("KB_Workflow")
                For Index = 1 To WS.UsedRange.RowCount - 1
                    Dim AD As String = Guid.NewGuid().ToString()
                    TI = New TransactionItem
                    TI.CommandType = DbCommandType.Text
                    TI.CommandText = "INSERT INTO SYS_WORKFLOW(WFID,RID,MD5,FW) VALUES(@WFID,@RID,@MD5,@FW)"
                    TI.Parameters.AddWithValue("@WFID", AD)
                    TI.Parameters.AddWithValue("@RID", RID)
                    TI.Parameters.AddWithValue("@MD5", GetCellsValue(WS, Index, "MD5"))
                    TI.Parameters.AddWithValue("@FW", GetCellsValue(WS, Index, "FW"))
                    CmdB.Transaction.Add(TI)
                Next

                '删除KB开头表
                Dim ExcelData() As Byte = WS.SaveToMemory(FileFormat.Excel8)
                Workbook2 = WorkbookSet2.Workbooks.OpenFromMemory(ExcelData)
                For Each ws1 As IWorksheet In Workbook2.Worksheets
                    If Left(ws1.Name, 3) = "KB_" Then
                        ws1.Delete()
                    End If
                Next

                ' Selecting the first sheet when it is visible makes it the active sheet of the
                ' stored file.
                If Workbook2.Worksheets(0).Visible = SheetVisibility.Visible Then
                    Workbook2.Worksheets(0).Select()
                End If

                ExcelData = Workbook2.SaveToMemory(FileFormat.Excel8, "")

                TI = New TransactionItem
                TI.CommandType = DbCommandType.Text
                ' Fills FILES of the template row inserted at the start of this batch, identified
                ' by the new RID.
                TI.CommandText = "UPDATE SYS_TEMPLATE SET FILES=@FILES WHERE RID='" + RID + "'"
                TI.Parameters.AddWithValue("@FILES", ExcelData)
                CmdB.Transaction.Add(TI)

                TI = New TransactionItem
                TI.CommandType = DbCommandType.Text
                ' Sets the field counter of SYS_SYSTEM (SITE '字段') to one more than the largest
                ' number formed by FIELDNAME from its third character on, or to 1 when SYS_FIELD
                ' is empty. A highest FIELDNAME of "FD125" gives 126. It runs last in the batch so
                ' the fields inserted above are counted.
                TI.CommandText = "UPDATE SYS_SYSTEM SET MAXID = (SELECT CASE WHEN COUNT([FIELDNAME])>0 THEN MAX(CAST(SUBSTR([FIELDNAME],3,LENGTH([FIELDNAME]) - 2) AS INT)) + 1 ELSE 1 END FROM SYS_FIELD) WHERE SITE = '字段'"
                CmdB.Transaction.Add(TI)

                ' On success the window closes. On failure E3057 is shown and the window stays
                ' open, keeping the sheet edits made above.
                Dim CmdBER2 As DbCommandExecuteResult = CmdB.Execute()
                If CmdBER2.ErrMsg = "" Then
                    WV.ReleaseLock()
                    W.Close()
                Else
                    WV.ReleaseLock()
                    Label2.Text = ""
                    C1MessageBox.Show(CmdBER2.ErrMsg, MsgT3 + "E3057", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Else
                Label2.Text = ""
                C1MessageBox.Show(CmdBER1.ErrMsg, MsgT3 + "E3058", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                WV.ReleaseLock()
                Exit Sub
            End If
            Label2.Text = ""
        Catch ex As Exception
            Label2.Text = ""
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            WV.ReleaseLock()
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Finds the first cell whose whole value equals the header x, matching case and searching row
    ''' by row, and returns the Text of the cell row rows below it. A missing header gives "".
    ''' Lookups go by name, so the column order of a KB sheet does not matter for these values, but
    ''' each call searches the sheet again.
    ''' </summary>
    Private Function GetCellsValue(ByVal ws As IWorksheet, ByVal row As Integer, ByVal x As String) As String
        GetCellsValue = ""
        Dim This As IRange = ws.Range.Find(x, ws.Range("A1"), FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, True)
        If This IsNot Nothing Then
            GetCellsValue = This.Offset(row, 0).Text
        End If
    End Function
    ''' <summary>
    ''' Uses the same lookup as GetCellsValue and writes v row rows below the header; nothing
    ''' happens when the header is absent.
    ''' </summary>
    Private Sub SetCellsValue(ByVal ws As IWorksheet, ByVal row As Integer, ByVal x As String, ByVal v As String)
        Dim This As IRange = ws.Range.Find(x, ws.Range("A1"), FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, True)
        If This IsNot Nothing Then
            This.Offset(row, 0).Value = v
        End If
    End Sub
    ''' <summary>
    ''' Returns True only for a non-empty name made of letters, digits and underscores.
    ''' Char.IsLetterOrDigit accepts any Unicode letter, so Chinese names pass. "T_01" passes, while
    ''' "T-01" and "a b" fail.
    ''' </summary>
    Private Function IsSqlName(ByVal s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        For Each c As Char In s
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Enables or disables Preview, Cancel and OK together; InputData turns them off while it runs.
    ''' </summary>
    Private Sub SetButton(ByVal x As Boolean)
        B_Preview.IsEnabled = x
        CancelButton.IsEnabled = x
        OKButton.IsEnabled = x
    End Sub
End Class
