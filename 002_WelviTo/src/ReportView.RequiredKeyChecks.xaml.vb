' Checks what was entered in the report sheet. VerifyRequired reports the first required field
' left empty, and VerifyKey reports rows of list tables whose key fields repeat. Both read field
' metadata from the SYS_TABLEFIELD and SYS_TABLE tables of Ds, and reach cells through named
' ranges found by passing a field or table name to Range. Each returns an empty string when the
' check passes; otherwise it returns a message built from a field alias or the key values plus a
' resource text. Both hold the ExcelView workbook lock while reading cells, and VerifyKey also
' calls ProtectExcel around its cell writes when IsProtect is set.
Imports SpreadsheetGear

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' 必填验证，引用Ds
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function VerifyRequired() As String
        ' Returns "" when every checked field is filled, otherwise the message for the first empty
        ' one found; fields are visited in SYS_TABLEFIELD row order and the scan stops at the
        ' first failure.
        VerifyRequired = ""

        Dim TID As String
        Dim TableName As String, FID As String, FieldName As String, FieldAlias As String, DataType As String, RequiredMsg As String
        Dim FieldValue As String
        ' Each row describes one field: TABLETYPE 1 is a single value read from the first cell of
        ' the range named FIELDNAME, TABLETYPE 2 is a column of a list table whose rows are the
        ' rows of the range named TABLENAME.
        Dim dtTable As System.Data.Wpf.Sqlite.DataTable = Ds.Tables("SYS_TABLEFIELD") '用于保存表字段信息，引用Ds
        Dim TaskFields As String = ""
        ' In workflow mode only fields listed as editable for the current task are checked; the
        ' appended comma makes the last name in the list end with a comma like all the others.
        If IsWF Then TaskFields = GetTaskFieldList("Edit") & "," '获取已定义的可编辑字段（逗号分隔）2013-8-16
        ' Taken before any cell is read and released in the Finally below.
        ExcelView.GetLock()
        Try
        For i As Integer = 1 To dtTable.Rows.Count
            If IsWF Then
                ' Appending a comma to the name means "Amount" is not found in a list holding only
                ' "AmountTax,"; the entry "全部" lets every field through.
                If InStr(TaskFields, dtTable.Rows(i - 1).Item("FIELDNAME") + ",") > 0 Or InStr(TaskFields, "全部,") > 0 Then
                    If CBool(dtTable.Rows(i - 1).Item("ISREQUIRED")) And dtTable.Rows(i - 1).Item("TABLETYPE") = 1 Then
                        FieldName = dtTable.Rows(i - 1).Item("FIELDNAME").ToString
                        FieldAlias = dtTable.Rows(i - 1).Item("FIELDALIAS").ToString
                        DataType = dtTable.Rows(i - 1).Item("DATATYPE").ToString
                        RequiredMsg = ""
                        If Not dtTable.Rows(i - 1).Item("REQUIREDMSG") Is Nothing Then RequiredMsg = dtTable.Rows(i - 1).Item("REQUIREDMSG").ToString
                        ' Value is turned into text by implicit conversion, so a number 0 gives
                        ' "0" and counts as filled; only Nothing or an empty string fails the
                        ' check.
                        If Range(FieldName).Cells(0, 0).Value Is Nothing Then
                            FieldValue = ""
                        Else
                            FieldValue = Range(FieldName).Cells(0, 0).Value
                        End If
                        If FieldValue = "" Then
                            If RequiredMsg = "" Then
                                ' Example: alias "Customer" gives "[Customer]" followed by the
                                ' C_Add046 resource text; a non-empty REQUIREDMSG replaces this
                                ' whole message.
                                VerifyRequired = "[" & FieldAlias & "]" + CStr(Application.Current.Resources("C_Add046"))
                                Exit For
                            Else
                                VerifyRequired = RequiredMsg
                                Exit For
                            End If
                        End If
                    End If
                    If CBool(dtTable.Rows(i - 1).Item("ISREQUIRED")) And dtTable.Rows(i - 1).Item("TABLETYPE") = 2 Then
                        TID = dtTable.Rows(i - 1).Item("TID").ToString
                        TableName = dtTable.Rows(i - 1).Item("TABLENAME").ToString
                        FID = dtTable.Rows(i - 1).Item("FID").ToString
                        FieldName = dtTable.Rows(i - 1).Item("FIELDNAME").ToString
                        FieldAlias = dtTable.Rows(i - 1).Item("FIELDALIAS").ToString
                        DataType = dtTable.Rows(i - 1).Item("DATATYPE").ToString
                        RequiredMsg = ""
                        If Not dtTable.Rows(i - 1).Item("REQUIREDMSG") Is Nothing Then RequiredMsg = dtTable.Rows(i - 1).Item("REQUIREDMSG").ToString
                        ' One list-table row per pass; r is 1-based while Cells offsets are
                        ' 0-based, hence r - 1.
                        For r As Integer = 1 To Range(TableName).RowCount '遍历主表每行
                            Dim IsRow As Boolean = False '是否必填行
                            Dim IsConst As Boolean = False '是否固定
                            Dim FieldNameTemp As String = "" '定义必填标识，取字段数组的第1个字段
                            ' The identity fields (ISTHE) of the same table decide whether a row
                            ' is in use; only rows in use must have the required field filled.
                            Dim drs = From p In dtTable.Rows Where p("TID") = TID And p("ISTHE") = True '获取主表标识字段
                            Dim drsT = From p In Ds.Tables("SYS_TABLE").Rows Where p("TID") = TID '获取主表是否固定标识，主表是第1行
                            ' ISCONST is taken from the first SYS_TABLE row with this TID; without
                            ' such a row the table is treated as not fixed.
                            If drsT.Count > 0 Then IsConst = drsT(0)("ISCONST")
                            For f As Integer = 1 To drs.Count
                                FieldNameTemp = drs(f - 1).Item("FIELDNAME").ToString
                                ' For a fixed table, a cell holding a formula does not count as
                                ' entered even when it shows text, so rows prefilled by formulas
                                ' are not forced to be complete; for other tables any shown text
                                ' marks the row.
                                If (Not IsConst And Range(FieldNameTemp).Cells(r - 1, 0).Text <> "") OrElse (IsConst And Not Range(FieldNameTemp).Cells(r - 1, 0).HasFormula And Range(FieldNameTemp).Cells(r - 1, 0).Text <> "") Then
                                    ' The first identity cell that passes the test above decides
                                    ' alone: a Boolean flag marks the row in use only when its
                                    ' text converts to True, and text "False" ends the search with
                                    ' the row not in use.
                                    If drs(f - 1).Item("ISBOOL") = True Then
                                        If CType(Range(FieldNameTemp).Cells(r - 1, 0).Text, Boolean) Then
                                            IsRow = True
                                            Exit For
                                        Else
                                            Exit For
                                        End If
                                    Else
                                        IsRow = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If IsRow Then
                                If Range(FieldName).Cells(r - 1, 0).Value Is Nothing Then
                                    ' Selects the empty cell so the user is taken to it; this
                                    ' happens only when the value is Nothing, not when the cell
                                    ' holds an empty string.
                                    Range(FieldName).Cells(r - 1, 0).Select()
                                    FieldValue = ""
                                Else
                                    FieldValue = Range(FieldName).Cells(r - 1, 0).Value
                                End If
                                If FieldValue = "" Then
                                    If RequiredMsg = "" Then
                                        VerifyRequired = "[" & FieldAlias & "]" + CStr(Application.Current.Resources("C_Add046"))
                                        ' Leaves only the row loop; the field loop is left by the
                                        ' test after the field block.
                                        Exit For
                                    Else
                                        VerifyRequired = RequiredMsg
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
                ' In workflow mode each field row ends here, so the checks below, which ignore the
                ' task field list, run only outside workflow mode.
                If VerifyRequired = "" Then Continue For
                Exit For
            End If
            ' Outside workflow mode every field with ISREQUIRED is checked with the same rules as
            ' above.
            If CBool(dtTable.Rows(i - 1).Item("ISREQUIRED")) And dtTable.Rows(i - 1).Item("TABLETYPE") = 1 Then
                FieldName = dtTable.Rows(i - 1).Item("FIELDNAME").ToString
                FieldAlias = dtTable.Rows(i - 1).Item("FIELDALIAS").ToString
                DataType = dtTable.Rows(i - 1).Item("DATATYPE").ToString
                RequiredMsg = ""
                If Not dtTable.Rows(i - 1).Item("REQUIREDMSG") Is Nothing Then RequiredMsg = dtTable.Rows(i - 1).Item("REQUIREDMSG").ToString
                If Range(FieldName).Cells(0, 0).Value Is Nothing Then
                    FieldValue = ""
                Else
                    FieldValue = Range(FieldName).Cells(0, 0).Value
                End If
                If FieldValue = "" Then
                    If RequiredMsg = "" Then
                        VerifyRequired = "[" & FieldAlias & "]" + CStr(Application.Current.Resources("C_Add046"))
                        Exit For
                    Else
                        VerifyRequired = RequiredMsg
                        Exit For
                    End If
                End If
            End If
            If CBool(dtTable.Rows(i - 1).Item("ISREQUIRED")) And dtTable.Rows(i - 1).Item("TABLETYPE") = 2 Then
                TID = dtTable.Rows(i - 1).Item("TID").ToString
                TableName = dtTable.Rows(i - 1).Item("TABLENAME").ToString
                FID = dtTable.Rows(i - 1).Item("FID").ToString
                FieldName = dtTable.Rows(i - 1).Item("FIELDNAME").ToString
                FieldAlias = dtTable.Rows(i - 1).Item("FIELDALIAS").ToString
                DataType = dtTable.Rows(i - 1).Item("DATATYPE").ToString
                RequiredMsg = ""
                If Not dtTable.Rows(i - 1).Item("REQUIREDMSG") Is Nothing Then RequiredMsg = dtTable.Rows(i - 1).Item("REQUIREDMSG").ToString
                For r As Integer = 1 To Range(TableName).RowCount '遍历主表每行
                    Dim IsRow As Boolean = False '是否必填行
                    Dim IsConst As Boolean = False '是否固定
                    Dim FieldNameTemp As String = "" '定义必填标识，取字段数组的第1个字段
                    Dim drs = From p In dtTable.Rows Where p("TID") = TID And p("ISTHE") = True '获取主表标识字段
                    Dim drsT = From p In Ds.Tables("SYS_TABLE").Rows Where p("TID") = TID '获取主表是否固定标识，主表是第1行
                    If drsT.Count > 0 Then IsConst = drsT(0)("ISCONST")
                    For f As Integer = 1 To drs.Count
                        FieldNameTemp = drs(f - 1).Item("FIELDNAME").ToString
                        If (Not IsConst And Range(FieldNameTemp).Cells(r - 1, 0).Text <> "") OrElse (IsConst And Not Range(FieldNameTemp).Cells(r - 1, 0).HasFormula And Range(FieldNameTemp).Cells(r - 1, 0).Text <> "") Then
                            If drs(f - 1).Item("ISBOOL") = True Then
                                If CType(Range(FieldNameTemp).Cells(r - 1, 0).Text, Boolean) Then
                                    IsRow = True
                                    Exit For
                                Else
                                    Exit For
                                End If
                            Else
                                IsRow = True
                                Exit For
                            End If
                        End If
                    Next
                    If IsRow Then
                        If Range(FieldName).Cells(r - 1, 0).Value Is Nothing Then
                            Range(FieldName).Cells(r - 1, 0).Select()
                            FieldValue = ""
                        Else
                            FieldValue = Range(FieldName).Cells(r - 1, 0).Value
                        End If
                        If FieldValue = "" Then
                            If RequiredMsg = "" Then
                                VerifyRequired = "[" & FieldAlias & "]" + CStr(Application.Current.Resources("C_Add046"))
                                Exit For
                            Else
                                VerifyRequired = RequiredMsg
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            ' Stops at the first message, whether it came from a single field or from a list-table
            ' row.
            If VerifyRequired <> "" Then Exit For
        Next
        ' The lock taken above is released on return, and also when a read throws (a flag text
        ' that is no Boolean).
        Finally
            ExcelView.ReleaseLock()
        End Try
    End Function

    ''' <summary>
    ''' 主键验证
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function VerifyKey() As String
        ' Returns "" when no duplicate key is found; the result is never reset and scanning goes
        ' on after a duplicate, so the message returned is the one from the last duplicate found.
        VerifyKey = ""
        Dim col As New Collection '用于保存字段名称
        Dim FieldName As String, FieldValue As String, FieldText As String, RowColValue As String, FieldAlias As String = ""
        Dim TableName As String = ""
        Dim rngFind As IRange
        Dim row As Integer
        Dim dtTable As System.Data.Wpf.Sqlite.DataTable = Ds.Tables("SYS_TABLE") '用于保存表信息，传入系统表集，引用Ds
        Dim dtTableField As System.Data.Wpf.Sqlite.DataTable = Ds.Tables("SYS_TABLEFIELD") '用于保存表字段信息，引用Ds
        ' Cells are written below, so ProtectExcel is called with False first and with True before
        ' returning.
        If IsProtect Then ProtectExcel(False, ExcelView.ActiveWorkbook) 'Modi20130224
        ExcelView.GetLock() '2013-10-30
        For i As Integer = 1 To dtTable.Rows.Count
            If dtTable.Rows(i - 1).Item("TABLETYPE") = 2 Then '主表不检查主键
                col.Clear() '清空集合
                TableName = dtTable.Rows(i - 1).Item("TABLENAME").ToString
                For ii As Integer = 1 To dtTableField.Rows.Count
                    ' Collects the indexes of SYS_TABLEFIELD rows that are both key and identity
                    ' fields of this table, each stored under its own index as key; col is read
                    ' back 1-based.
                    If dtTable.Rows(i - 1).Item("TID") = dtTableField.Rows(ii - 1).Item("TID") And dtTableField.Rows(ii - 1).Item("ISKEY") = True And dtTableField.Rows(ii - 1).Item("ISTHE") = True Then
                        col.Add(ii - 1, ii - 1)
                    End If
                Next
                For r As Integer = 1 To Range(TableName).RowCount
                    RowColValue = ""
                    ' Example with key fields code and line holding "A01" and "2": code finds
                    ' another row with A01, then line must also read 2 on that same row for a
                    ' duplicate.
                    For c As Integer = 1 To col.Count
                        FieldName = dtTableField.Rows(col(c)).Item("FIELDNAME").ToString
                        FieldAlias = dtTableField.Rows(col(c)).Item("FIELDALIAS").ToString
                        Dim CellValue As Object = Range(FieldName).Cells(r - 1, 0).Value
                        If Range(FieldName).Cells(r - 1, 0).Value Is Nothing Then
                            FieldValue = ""
                            FieldText = ""
                        Else
                            FieldValue = Range(FieldName).Cells(r - 1, 0).Value
                            FieldText = ""
                            If Range(FieldName).Cells(r - 1, 0).HasFormula Then FieldText = Range(FieldName).Cells(r - 1, 0).Formula
                            If c = 1 Then '第一个字段
                                ' The placeholder replaces this row's own first key so that the
                                ' Find below cannot match the row itself, only another row with
                                ' the same value; RangeChanged is unhooked around the write so the
                                ' change handler does not react to it.
                                RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                Range(FieldName).Cells(r - 1, 0).Value = "主键验证" '为了能引发主键检查
                                AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                            End If
                        End If
                        ' The first key field locates a candidate row. Each later key field must
                        ' hold the same value on that row, and a duplicate is reported only when
                        ' the last key field also matches.
                        If c = 1 Then '第一个字段
                            row = 0
                            ' An empty key is no duplicate: the row has no key yet.
                            rngFind = If(FieldValue = "", Nothing, Range(FieldName).Find(FieldValue, Range(FieldName), FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, False))
                            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                            ' Restores the cell exactly as it was: the formula if it had one,
                            ' otherwise the value, number or date as it was, read before the
                            ' placeholder went in.
                            If FieldText = "" Then
                                Range(FieldName).Cells(r - 1, 0).Value = CellValue
                            Else
                                Range(FieldName).Cells(r - 1, 0).Formula = FieldText
                            End If
                            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                            If Not rngFind Is Nothing Then
                                ' Row is the absolute sheet row of the match.
                                row = rngFind.Row
                                RowColValue = RowColValue & FieldValue & ","
                                If c = col.Count Then
                                    VerifyKey = "[" & FieldValue & "]" + CStr(Application.Current.Resources("C_Add047")) '有重复主键
                                    Exit For
                                End If
                            Else
                                ' No other row holds the first key, so the remaining key fields of
                                ' this row are skipped.
                                Exit For
                            End If
                        Else
                            RowColValue = RowColValue & FieldValue & ","
                            ' row - Range(TableName).Row turns the sheet row into an offset from
                            ' the table's top; for example, a table starting at row 4 with a match
                            ' at row 7 gives offset 3. Later key fields are compared as text, and
                            ' only on the row Find returned.
                            If CStr(Range(FieldName).Cells(row - Range(TableName).Row, 0).Value) = FieldValue Then
                                If c = col.Count Then
                                    ' RowColValue holds "A01,2," at this point, so the trailing
                                    ' comma is cut and the message shows "[A01,2]" followed by the
                                    ' C_Add047 text.
                                    VerifyKey = "[" & Microsoft.VisualBasic.Left(RowColValue, RowColValue.Length - 1) & "]" + CStr(Application.Current.Resources("C_Add047")) '有重复主键
                                    Exit For
                                End If
                            Else
                                ' A differing value means no duplicate on the found row; the next
                                ' row of the table is checked.
                                Exit For
                            End If
                        End If
                    Next
                Next
            End If
        Next
        If IsProtect Then ProtectExcel(True, ExcelView.ActiveWorkbook) 'Modi20130224
        ' Released only when the workbook set holds a lock.
        If ExcelView.ActiveWorkbookSet.HasLock Then '防止没有Lock直接释放
            ExcelView.ReleaseLock() '2013-10-30
        End If
    End Function


End Class
