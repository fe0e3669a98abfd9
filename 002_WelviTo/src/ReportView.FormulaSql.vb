' Turns report formula SQL written against the current report into SQLite-ready text, and rewrites
' UPDATE and INSERT statements and table names before they run. `本报表` field references are
' replaced with values read from the SpreadsheetGear workbook through named ranges. Field and
' table metadata come from the SYS_TABLEFIELD and SYS_TABLE tables in Ds, and the ID member
' supplies the current record key. Workbook cells are read only between ExcelView.GetLock and
' ReleaseLock. ReplaceWhere inlines values while ReplaceUpdate keeps column references, and both
' then map SQL Server-style calls to strftime or upper-case function names.
Imports System.Windows.Controls
Imports System.Windows
Imports Microsoft.Win32
Imports C1.WPF
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Drawing
Imports Newtonsoft.Json
Imports System.Linq
Imports WelviTo.DataView
Imports C1.WPF.DataGrid
Imports System.Globalization

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl
    Public W As C1Window
    ''' <summary>
    ''' Class-level field that the ReplaceWhere loop assigns, so after that call it holds the last
    ''' SYS_TABLEFIELD field name; UpdateAnalysis declares a local FN that hides it.
    ''' </summary>
    Dim FN As String
    ''' <summary>
    ''' Pipe-separated flow node text that GetNodeLink searches.
    ''' </summary>
    Dim FlowText As String
    ''' <summary>
    ''' Node strings read by GetTaskFieldList, which returns an empty string while this is Nothing.
    ''' </summary>
    Dim FlowNodes As IEnumerable(Of String)
    ''' <summary>
    ''' Callers check for Nothing first, since Value.ToString is called. Example: 12.5 gives "12.5"
    ''' in invariant round-trip form, "abc" gives "'abc'", and "O'Brien" gives "'O''Brien'". NaN and
    ''' infinity are quoted as text instead of becoming a bare number.
    ''' </summary>
    Private Function NumericLiteral(Value As Object) As String
        Dim Number As Double
        If Double.TryParse(Value.ToString, Number) AndAlso Not Double.IsNaN(Number) AndAlso Not Double.IsInfinity(Number) Then
            Return Number.ToString("R", CultureInfo.InvariantCulture)
        End If
        Return "'" & Replace(Value.ToString, "'", "''") & "'"
    End Function
    ''' <summary>
    ''' Inlines current report values into a WHERE text. If ChangeAddress is empty, a multi-row
    ''' field compared with "=" becomes an IN list of all its non-empty cells. Otherwise only the
    ''' cell on the changed row is used.
    ''' </summary>
    Private Function ReplaceWhere(FW As String, ChangeAddress As String) As String
        Dim DataType As String
        Dim ATF As System.Data.Wpf.Sqlite.DataTable
        Dim TableName As String
        Dim AFN As String
        Dim TableType As Integer
        Dim i As Integer
        ATF = Ds.Tables("SYS_TABLEFIELD")
        '替换本表单字段
        ExcelView.GetLock()
        ' Finally releases the workbook lock even if a Range lookup throws.
        Try
        For i = 1 To ATF.Rows.Count
            FN = ATF.Rows(i - 1).Item("FIELDNAME").ToString

            TableName = ATF.Rows(i - 1).Item("TABLENAME").ToString
            DataType = ATF.Rows(i - 1).Item("DATATYPE").ToString
            TableType = ATF.Rows(i - 1).Item("TABLETYPE")
            ' A reference ending in "x" becomes the bare column name, so it reads the queried
            ' table's own column. This must run before the value substitutions below, which would
            ' otherwise consume it.
            FW = Replace(FW, "本报表.[" & FN & "]x", FN & "x")
            FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]x", FN & "x")
            FW = Replace(FW, "本报表." & TableName & "." & FN & "x", FN & "x")

            ' Normalises the unbracketed dotted form so the bracketed replacements below catch it.
            FW = Replace(FW, "本报表." & TableName & "." & FN, "本报表.[" & FN & "]")
            FW = Replace(FW, "本报表.[" & TableName & "].[ID]", "'" & ID & "'")
            FW = Replace(FW, "本报表.[ID]", "'" & ID & "'")
            ' TABLETYPE 1 fields are read from the first cell of their named range. Example: a
            ' decimal field holding 3.5 turns "本报表.[PRICE]" into 3.5, and an empty cell turns it
            ' into 0.
            If (DataType = "整数型" Or DataType = "小数型") And TableType = 1 Then
                If Range(FN).Cells(0, 0).Value Is Nothing Then
                    FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", 0)
                    FW = Replace(FW, "本报表.[" & FN & "]", 0)
                Else
                    FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", NumericLiteral(Range(FN).Cells(0, 0).Value))
                    FW = Replace(FW, "本报表.[" & FN & "]", NumericLiteral(Range(FN).Cells(0, 0).Value))
                End If
            ElseIf DataType = "日期型" And TableType = 1 Then
                If Range(FN).Cells(0, 0).Value Is Nothing Then
                    FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", " '' ")
                    FW = Replace(FW, "本报表.[" & FN & "]", " '' ")
                Else
                    ' A numeric date is a workbook serial and is converted to a yyyy-MM-dd
                    ' HH:mm:ss literal. A text date is quoted as it stands.
                    If Range(FN).Cells(0, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                        FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", "'" & Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss") & "'")
                        FW = Replace(FW, "本报表.[" & FN & "]", "'" & Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss") & "'")
                    Else
                        FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", "'" & Replace(Range(FN).Cells(0, 0).Value.ToString, "'", "''") & "'")
                        FW = Replace(FW, "本报表.[" & FN & "]", "'" & Replace(Range(FN).Cells(0, 0).Value.ToString, "'", "''") & "'")
                    End If
                End If
            ElseIf TableType = 1 Then
                If Range(FN).Cells(0, 0).Value Is Nothing Then
                    FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", " '' ")
                    FW = Replace(FW, "本报表.[" & FN & "]", " '' ")
                Else
                    If Range(FN).Cells(0, 0).Value.ToString = "" Then
                        FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", " '' ")
                        FW = Replace(FW, "本报表.[" & FN & "]", " '' ")
                    Else
                        Dim FR As String = Replace(Range(FN).Cells(0, 0).Value.ToString, "'", "''")
                        FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", "'" & FR & "'")
                        FW = Replace(FW, "本报表.[" & FN & "]", "'" & FR & "'")
                        ' Removes the quotes when the reference sat inside a LIKE pattern.
                        ' Example: with "abc", "'%本报表.[NAME]%'" first becomes "'%'abc'%'" and then
                        ' "'%abc%'".
                        FW = Replace(FW, "%'" & FR & "'%", "%" & FR & "%")
                        FW = Replace(FW, "%'" & FR & "'", "%" & FR & "")
                        FW = Replace(FW, "'" & FR & "'%", FR & "%")
                        FW = Replace(FW, "'%" & FR & "'", "%" & FR & "")
                        FW = Replace(FW, "% '" & FR & "' %", "% " & FR & " %")
                    End If
                End If
            Else
                AFN = ""
                ' The list is built only when the field is referenced. Empty cells are skipped, so
                ' rows 1, empty and 3 give "1,3" for a number field.
                If InStr(FW, "本报表.[" & FN & "]") > 0 Or InStr(FW, "本报表.[" & TableName & "].[" & FN & "]") > 0 Then
                    For r = 1 To Range(FN).RowCount
                        If Not Range(FN).Cells(r - 1, 0).Value Is Nothing Then
                            If DataType = "整数型" Or DataType = "小数型" Then
                                AFN = AFN & NumericLiteral(Range(FN).Cells(r - 1, 0).Value) & ","
                            ElseIf DataType = "日期型" Then
                                If Range(FN).Cells(r - 1, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                                    AFN = AFN & "'" & Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(r - 1, 0).Value), "yyyy-MM-dd HH:mm:ss") & "',"
                                Else
                                    AFN = AFN & "'" & Replace(Range(FN).Cells(r - 1, 0).Value.ToString, "'", "''") & "',"
                                End If
                            Else
                                AFN = AFN & "'" & Replace(Range(FN).Cells(r - 1, 0).Value.ToString, "'", "''") & "',"
                            End If
                        End If
                    Next
                    ' Drops the trailing comma added after each value.
                    If AFN.Length > 0 Then AFN = Left(AFN, AFN.Length - 1)
                    If AFN = "" Then
                        If DataType = "整数型" Or DataType = "小数型" Then
                            FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", " 0 ")
                            FW = Replace(FW, "本报表.[" & FN & "]", " 0 ")
                        Else
                            FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", " '' ")
                            FW = Replace(FW, "本报表.[" & FN & "]", " '' ")
                        End If
                    Else
                        ' A parenthesised reference such as "IN (本报表.[QTY])" takes the whole list.
                        FW = Replace(FW, "(本报表.[" & TableName & "].[" & FN & "])", "(" & AFN & ")")
                        FW = Replace(FW, "(本报表.[" & FN & "])", "(" & AFN & ")")
                        If ChangeAddress <> "" Then
                            Dim Rs As Integer
                            Dim Rl As Integer
                            ' Rs and Rl are worksheet row numbers, and their difference is the
                            ' cell offset. Example: range at row 10 and change at row 12 use the
                            ' third cell. A change outside the range falls back to the first cell.
                            Rs = Range(ChangeAddress).Row
                            Rl = Range(FN).Row
                            If Rs < Rl Or Rs >= Range(FN).Row + Range(FN).RowCount Then Rs = Rl
                            If Not Range(FN).Cells(Rs - Rl, 0).Value Is Nothing Then '以第一行的值来填充
                                If DataType = "整数型" Or DataType = "小数型" Then
                                    AFN = NumericLiteral(Range(FN).Cells(Rs - Rl, 0).Value)
                                ElseIf DataType = "日期型" Then
                                    If Range(FN).Cells(Rs - Rl, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                                        AFN = "'" & Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(Rs - Rl, 0).Value), "yyyy-MM-dd HH:mm:ss") & "'"
                                    Else
                                        AFN = "'" & Replace(Range(FN).Cells(Rs - Rl, 0).Value.ToString, "'", "''") & "'"
                                    End If
                                Else
                                    AFN = "'" & Replace(Range(FN).Cells(Rs - Rl, 0).Value.ToString, "'", "''") & "'"
                                End If
                                FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", AFN)
                                FW = Replace(FW, "本报表.[" & FN & "]", AFN)
                            Else
                                If DataType = "整数型" Or DataType = "小数型" Then
                                    FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", " 0 ")
                                    FW = Replace(FW, "本报表.[" & FN & "]", " 0 ")
                                Else
                                    FW = Replace(FW, "本报表.[" & TableName & "].[" & FN & "]", " '' ")
                                    FW = Replace(FW, "本报表.[" & FN & "]", " '' ")
                                End If
                            End If
                        Else
                            ' Covers "=" followed by zero, one or two spaces. Example:
                            ' "ID=本报表.[QTY]" becomes "ID IN (1,3)".
                            FW = Replace(FW, "=本报表.[" & FN & "]", "IN (" & AFN & ")")
                            FW = Replace(FW, "= 本报表.[" & FN & "]", "IN (" & AFN & ")")
                            FW = Replace(FW, "=  本报表.[" & FN & "]", "IN (" & AFN & ")")
                        End If
                    End If
                End If
            End If
        Next
        Finally
            ExcelView.ReleaseLock()
        End Try
        '处理函数
        FW = Replace(FW, "DATEPART(WK,", "strftime('%W',")
        ' YEAR, MONTH and DAY give numbers, so MONTH(x)=3 matches March.
        FW = GetYMD(FW, True)
        ' Replace compares case-sensitively by default, which is why differently cased spellings
        ' are listed separately, as for GETPYM below.
        FW = Replace(FW, "DateAdd(d,", "DATEAS(")
        FW = Replace(FW, "DateAdd(m,", "DATEAM(")
        FW = Replace(FW, "DateAdd(yy,", "DATEAY(")
        FW = Replace(FW, "LEFT(", "LEFTS(")
        FW = Replace(FW, "Convert(Varchar(100),", "CONVERTS(")
        FW = Replace(FW, "Convert(Varchar(10),", "CONVERTS(")
        FW = Replace(FW, "CONVERT(VARCHAR,", "CONVERTS(")
        FW = Replace(FW, "Datediff(Y", "DATEDIFFS('D'")
        FW = Replace(FW, "Datediff(d", "DATEDIFFS('D'")
        FW = Replace(FW, "DBO.GETPYM(", "GETPYM(")
        FW = Replace(FW, "dbo.GetPYM(", "GETPYM(")

        FW = Replace(FW, "DBO.GETDF(", "GETDF(")
        Return FW
    End Function

    ''' <summary>
    ''' Returns " AND " followed by TABLE.ID of the last SYS_TABLE row with TABLETYPE 1, or only "
    ''' AND " if there is none.
    ''' </summary>
    Private Function ReplaceLink() As String
        Dim Link As String
        Link = ""
        Dim ATM As System.Data.Wpf.Sqlite.DataTable
        ATM = Ds.Tables("SYS_TABLE")
        Dim i As Integer
        Dim IDColumnName As String = ""
        For i = 1 To ATM.Rows.Count
            If ATM.Rows(i - 1).Item("TABLETYPE") = 1 Then IDColumnName = ATM.Rows(i - 1).Item("TABLENAME").ToString & ".ID"
        Next
        Return Link & " AND " & IDColumnName
    End Function
    ''' <summary>
    ''' Rewrites "UPDATE T SET ... FROM T,B WHERE ..." into a FROM-less UPDATE. Example with ID 5:
    ''' "UPDATE A SET A.X=B.Y FROM A,B WHERE A.ID='5' AND B.ID='5'" gives "UPDATE A SET X=(SELECT Y
    ''' FROM B WHERE A.ID='5' AND B.ID='5') WHERE A.ID='5'". Statements without FROM come back
    ''' unchanged.
    ''' </summary>
    Private Function UpdateAnalysis(FC As String) As String
        Dim FN As String
        Dim FU As String
        Dim TS As String
        Dim FA() As String
        Dim FF As String
        Dim FW As String
        Dim ATF As System.Data.Wpf.Sqlite.DataTable
        Dim TableName As String
        Dim i As Integer
        Dim PointPosition As Integer
        Dim SpacePosition As Integer
        Dim ActuallyFN As String
        ' Keywords must be upper case. The offsets 7, 4, 5 and 6 are each keyword's length plus
        ' one space, and the statement is expected to contain WHERE.
        If FC.IndexOf("FROM") > -1 Then
            PointPosition = FC.IndexOf("UPDATE")
            SpacePosition = FC.IndexOf(" ", PointPosition + 7)
            FU = FC.Substring(PointPosition + 7, SpacePosition - (PointPosition + 7)).Replace(" ", "")
            PointPosition = FC.IndexOf("SET")
            SpacePosition = FC.IndexOf("FROM", PointPosition + 4)
            FF = FC.Substring(PointPosition + 4, SpacePosition - (PointPosition + 4))
            PointPosition = FC.IndexOf("FROM")
            SpacePosition = FC.IndexOf(" ", PointPosition + 5)
            ' The FROM list ends at the first space, so its table names must be joined by commas
            ' without spaces.
            FN = FC.Substring(PointPosition + 5, SpacePosition - (PointPosition + 5)).Replace(FU & ",", "")
            PointPosition = FC.IndexOf("WHERE")
            SpacePosition = FC.Length
            FW = FC.Substring(PointPosition + 6, SpacePosition - (PointPosition + 6))
            TS = FW
            FA = FN.Split(",")
            FF = FF.Replace(FU & ".", "")
            ATF = Ds.Tables("SYS_TABLEFIELD")
            For i = 0 To FA.Count - 1
                ' Drops the per-table ID join conditions, leaving the conditions that select
                ' target rows.
                TS = TS.Replace(" AND " & FA(i) & ".ID='" & ID & "'", "")
            Next
            For i = 0 To ATF.Rows.Count - 1
                TableName = ATF.Rows(i).Item("TABLENAME")
                ActuallyFN = ATF.Rows(i).Item("FIELDNAME")
                ' Each known Table.Field becomes a scalar subquery filtered by the original WHERE
                ' text, so it yields the joined table's value.
                FF = FF.Replace(TableName & "." & ActuallyFN, "(SELECT " & ActuallyFN & " FROM " & TableName & " WHERE " & FW & ")")
                TS = TS.Replace("[" & TableName & "].[" & ActuallyFN & "]", "(SELECT " & ActuallyFN & " FROM " & TableName & " WHERE " & FW & ")")

            Next
            Return "UPDATE " & FU & " SET " & FF & " WHERE " & TS
        Else
            Return FC
        End If
    End Function
    ''' <summary>
    ''' Strips "Table." prefixes of the INSERT target, which is taken between "INTO " and "(".
    ''' Example: "INSERT INTO T (A) SELECT T.A FROM S" gives "...SELECT A FROM S". Returns Nothing
    ''' when there is no FROM.
    ''' </summary>
    Private Function InsertAnalysis(FC As String) As String
        Dim FU As String
        Dim PointPosition As Integer
        Dim SpacePosition As Integer
        If FC.IndexOf("FROM") > -1 Then
            PointPosition = FC.IndexOf("INTO")
            SpacePosition = FC.IndexOf("(", PointPosition + 5)
            FU = FC.Substring(PointPosition + 5, SpacePosition - (PointPosition + 5)).Replace(" ", "")

            Return FC.Replace(FU & ".", "")
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Unlike ReplaceWhere, report references become "[Table].[Field]" column references rather
    ''' than cell values, and only ID is inlined. It then applies a smaller set of function
    ''' rewrites.
    ''' </summary>
    Private Function ReplaceUpdate(FF As String) As String
        Dim DataType As String
        Dim ATF As System.Data.Wpf.Sqlite.DataTable
        Dim TableName As String
        Dim FieldName As String
        ATF = Ds.Tables("SYS_TABLEFIELD")
        '替换本表单字段
        For i = 1 To ATF.Rows.Count
            TableName = ATF.Rows(i - 1).Item("TABLENAME").ToString
            FieldName = ATF.Rows(i - 1).Item("FIELDNAME").ToString
            DataType = ATF.Rows(i - 1).Item("DATATYPE").ToString
            FF = Replace(FF, "本报表.[" & TableName & "].[" & FieldName & "]", "[" & TableName & "].[" & FieldName & "]")
            FF = Replace(FF, "本报表.[" & FieldName & "]", "[" & TableName & "].[" & FieldName & "]")
            FF = Replace(FF, "本报表.[" & TableName & "].[ID]", "'" & ID & "'")
            FF = Replace(FF, "本报表.[ID]", "'" & ID & "'")
        Next
        '处理函数
        FF = Replace(FF, "DATEPART(WK,", "strftime('%W',")
        FF = GetYMD(FF, True)
        FF = Replace(FF, "DateAdd(d,", "DATEAS(")
        FF = Replace(FF, "LEFT(", "LEFTS(")
        FF = Replace(FF, "Convert(Varchar(100),", "CONVERTS(")

        FF = Replace(FF, "CONVERT(VARCHAR,", "CONVERTS(")
        Return FF
    End Function
    ''' <summary>
    ''' Swaps each SYS_TABLE name for its TEMPNAME in bracketed, dotted and space-followed forms, by
    ''' plain substring replacement.
    ''' </summary>
    Private Function ReplaceTempTable(FF As String)
        Dim ATF As System.Data.Wpf.Sqlite.DataTable
        Dim TableName As String
        Dim TempName As String
        Dim NewFF As String
        NewFF = FF
        ATF = Ds.Tables("SYS_TABLE")
        '替换本表单字段
        For i = 1 To ATF.Rows.Count
            TableName = ATF.Rows(i - 1).Item("TABLENAME")
            TempName = ATF.Rows(i - 1).Item("TEMPNAME")
            ' The bracketed form is replaced first so that its brackets are removed together with
            ' the name.
            NewFF = Replace(NewFF, "[" & TableName & "]", TempName)
            NewFF = Replace(NewFF, TableName & ".", TempName & ".")
            NewFF = Replace(NewFF, TableName & " ", TempName & " ")
        Next
        Return NewFF
    End Function
    ''' <summary>
    ''' Returns the RowList entry stored for FT, or 0 when there is no such key.
    ''' </summary>
    Private Function GetRowCount(FT As String) As Integer
        GetRowCount = 0
        If RowList.Contains(FT) = True Then
            GetRowCount = RowList.Item(FT)
        End If
    End Function
    ''' <summary>
    ''' True when the zero-based row RowIndex of the named range has any cell that is neither
    ''' Nothing nor "".
    ''' </summary>
    Private Function GetRowData(TableName As String, RowIndex As Integer) As Boolean
        GetRowData = False
        Dim r As Integer
        ExcelView.GetLock()
        For r = 1 To Range(TableName).ColumnCount
            If Not Range(TableName).Cells(RowIndex, r - 1).Value Is Nothing Then
                If Range(TableName).Cells(RowIndex, r - 1).Value.ToString <> "" Then
                    GetRowData = True
                    Exit For
                End If
            End If
        Next
        ExcelView.ReleaseLock()
    End Function
    ''' <summary>
    ''' Counts rows of the TableName range that hold some non-empty cell while the same row of the
    ''' AFN column is Nothing.
    ''' </summary>
    Private Function GetRowDataCount(TableName As String, AFN As String) As Integer
        Dim r As Integer
        Dim c As Integer
        ExcelView.GetLock()
        Try
        For r = 1 To Range(TableName).RowCount
            For c = 1 To Range(TableName).ColumnCount
                If Not Range(TableName).Cells(r - 1, c - 1).Value Is Nothing Then
                    If Range(TableName).Cells(r - 1, c - 1).Value.ToString <> "" And Range(AFN).Cells(r - 1, 0).Value Is Nothing Then
                        GetRowDataCount = GetRowDataCount + 1
                        ' Exit For leaves only the column loop, so each row is counted at most
                        ' once.
                        Exit For
                    End If
                End If
            Next
        Next
        Finally
            ExcelView.ReleaseLock()
        End Try
        Return GetRowDataCount
    End Function
    ''' <summary>
    ''' The From source is split when the query is built, but the Contains filter runs each time the
    ''' result is enumerated.
    ''' </summary>
    Private Function GetNodeLink(ByVal TJ As String) As IEnumerable(Of String)
        Return From s As String In Split(FlowText, "|") Where s.Contains(TJ)
    End Function
    ''' <summary>
    ''' Builds a comma-terminated list of the task field names in each node, taking the edit setting
    ''' for "Edit" and the other setting for any other Type.
    ''' </summary>
    Private Function GetTaskFieldList(Type As String) As String
        Dim Result As String = ""
        If FlowNodes Is Nothing Then
            Return Result
        Else
            Dim aryText() As String, aryField() As String
            ' FlowNodes has no indexer, so FlowNodes(i - 1) resolves to ElementAtOrDefault and
            ' walks the sequence from its start on each pass.
            For i As Integer = 1 To FlowNodes.Count
                ' Example: if part 8 is "a△b△c=AMOUNT△d△e=无", Edit reads "c=AMOUNT" and adds
                ' "AMOUNT,", while any other Type reads "e=无".
                aryText = Split(Split(FlowNodes(i - 1), "▲")(8), "△") '获取"任务"界面分隔符之间的值
                If Type = "Edit" Then
                    aryField = Split(aryText(2), "=")
                Else
                    aryField = Split(aryText(4), "=")
                End If
                ' "无" and an empty value after "=" are both treated as no field.
                If aryField(1) <> "" And aryField(1) <> "无" Then Result = Result & aryField(1) & ","
            Next

            Return Result
        End If

    End Function
End Class
