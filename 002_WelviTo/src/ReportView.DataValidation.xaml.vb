' Checks and prepares the spreadsheet-based report form against the field definitions in the
' SYS_TABLEFIELD table of Ds. VerifyData reads each defined field's named range: one cell for
' main-table fields (TABLETYPE 1) and one cell per row for detail fields (TABLETYPE 2). It stops
' at the first value whose type or length breaks the definition, selects that cell and returns a
' message built from resources; an empty result means every field passed. EditArea unlocks
' editable fields and DIMArea writes defaults or list validation; in workflow mode both are
' limited to the fields named by GetTaskFieldList("Edit"), unless that list contains "全部,". Both
' setup functions detach ExcelView_RangeChanged and hold the workbook lock while they change
' cells, then reattach the handler on success and on failure.
Imports System.Data.Wpf.Sqlite
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls
Imports C1.WPF.C1Chart
Imports C1.WPF
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports SpreadsheetGear.Shapes

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl



#Region "数据校验"

    ''' <summary>
    ''' 数据集校验
    ''' </summary>
    Private Function VerifyData() As String
        ' StrList holds at most one message, the first failure found, and stays "" when every
        ' field passes; it is the function's result.
        Dim StrList As String = ""
        Dim FieldName As String
        Dim DataType As String
        Dim FieldAlias As String
        Dim FieldLength As Integer
        Dim TableName As String
        Dim FiledValue As String = ""

        ' Each row of this table describes one field, whose FIELDNAME is also the name of a range
        ' in the workbook.
        Dim dt = Ds.Tables("SYS_TABLEFIELD")
        ' The lock is held for all reads and is released in the Finally block at the end.
        ExcelView.GetLock()
        Try

        ' Field definitions are walked in table order, so the reported error is for the earliest
        ' failing field in that order.
        For r = 1 To dt.Rows.Count
            If dt.Rows(r - 1)("TABLETYPE") = 1 Then
                FieldName = dt.Rows(r - 1)("FIELDNAME").ToString
                FieldAlias = dt.Rows(r - 1)("FIELDALIAS").ToString
                DataType = dt.Rows(r - 1)("DATATYPE").ToString
                FieldLength = dt.Rows(r - 1)("FIELDLENGTH")
                '获取要校验的区域内容
                If Range(FieldName).Cells(0, 0).Value Is Nothing Then
                    FiledValue = ""
                Else
                    ' Date fields need normalising because a date cell may hold either a serial
                    ' number or text.
                    If DataType = "日期型" Then
                        If Range(FieldName).Cells(0, 0).Value.ToString <> "" Then
                            ' A numeric cell is a workbook date serial, which NumberToDateTime
                            ' converts using the workbook's date system. The result is formatted
                            ' as 19-character "yyyy-MM-dd HH:mm:ss" text, so a FIELDLENGTH below
                            ' 19 makes any such date fail the length check later.
                            If Range(FieldName).Cells(0, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                                FiledValue = Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FieldName).Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss")
                            Else
                                Try
                                    ' For a text cell, FormatDateTime needs a Date, so unparseable
                                    ' text throws here and the catch reports the raw text as a
                                    ' type error at once.
                                    FiledValue = FormatDateTime(Range(FieldName).Cells(0, 0).Value, DateFormat.GeneralDate)
                                Catch ex As Exception
                                    FiledValue = Range(FieldName).Cells(0, 0).Value.ToString
                                    StrList = FieldAlias & ":" & "[" & FiledValue & "]" & Application.Current.Resources("C_Add094") & DataType & Application.Current.Resources("C_Add095")

                                    ' Selecting the sheet first and then the cell brings the
                                    ' failing cell into view; every failure below repeats this
                                    ' pattern.
                                    CType(Range(FieldName).Worksheet, IWorksheet).Select()
                                    Range(FieldName).Cells(0, 0).Select()
                                    ' In the main-table branch this Exit For leaves the outer
                                    ' field loop directly.
                                    Exit For
                                End Try
                            End If
                        Else
                            FiledValue = ""
                        End If
                    Else
                        ' Non-date values go through implicit conversion to String, so a numeric
                        ' cell holding 12 becomes "12".
                        FiledValue = Range(FieldName).Cells(0, 0).Value
                    End If
                End If

                '校验数据类型
                If DataType = "整数型" And IsNumeric(FiledValue) And FiledValue <> "" Then
                    If InStr(FiledValue, ".") > 0 Then
                        StrList = FieldAlias & ": [" & FiledValue & "]" & Application.Current.Resources("C_Add094") & DataType & Application.Current.Resources("C_Add095")
                        CType(Range(FieldName).Worksheet, IWorksheet).Select()
                        Range(FieldName).Cells(0, 0).Select()
                        Exit For
                    End If
                End If

                ' Non-empty values that are not numeric, such as "abc", fail the type check for
                ' both integer and decimal fields.
                If (DataType = "整数型" Or DataType = "小数型") And Not IsNumeric(FiledValue) And FiledValue <> "" Then
                    StrList = FieldAlias & ": [" & FiledValue & "]" & Application.Current.Resources("C_Add094") & DataType & Application.Current.Resources("C_Add095")
                    CType(Range(FieldName).Worksheet, IWorksheet).Select()
                    Range(FieldName).Cells(0, 0).Select()
                    Exit For
                End If

                ' Non-empty date text that IsDate does not recognise fails here with the same type
                ' message.
                If DataType = "日期型" And FiledValue <> "" Then
                    If Not IsDate(FiledValue) Then
                        StrList = FieldAlias & ": [" & FiledValue & "]" & Application.Current.Resources("C_Add094") & DataType & Application.Current.Resources("C_Add095")
                        CType(Range(FieldName).Worksheet, IWorksheet).Select()
                        Range(FieldName).Cells(0, 0).Select()
                        Exit For
                    End If
                End If

                '校验长度
                If FiledValue.Length > FieldLength And (DataType = "日期型" Or DataType = "文本型") Then
                    StrList = "[" & FieldAlias & "]" & Application.Current.Resources("C_Add096") & FieldLength.ToString & Application.Current.Resources("C_Add097")
                    CType(Range(FieldName).Worksheet, IWorksheet).Select()
                    Range(FieldName).Cells(0, 0).Select()
                    Exit For
                End If

                ' Numeric length is measured on the value after CDbl and then CStr, so "0123.50"
                ' counts as "123.5", 5 characters. The limit therefore includes the decimal point
                ' and any minus sign.
                If (DataType = "整数型" Or DataType = "小数型") And IsNumeric(FiledValue) Then
                    If Len(CStr(CDbl(FiledValue))) > FieldLength Then
                        StrList = "[" & FieldAlias & "]" & Application.Current.Resources("C_Add096") & FieldLength.ToString & Application.Current.Resources("C_Add097")
                        CType(Range(FieldName).Worksheet, IWorksheet).Select()
                        Range(FieldName).Cells(0, 0).Select()
                        Exit For
                    End If
                End If
            End If

            '处理明细数据
            If dt.Rows(r - 1)("TABLETYPE") = 2 Then
                TableName = dt.Rows(r - 1)("TABLENAME").ToString
                FieldName = dt.Rows(r - 1)("FIELDNAME").ToString
                FieldAlias = dt.Rows(r - 1)("FIELDALIAS").ToString
                DataType = dt.Rows(r - 1)("DATATYPE").ToString
                FieldLength = dt.Rows(r - 1)("FIELDLENGTH")

                '逐行对明细数据进行校验
                For a = 1 To Range(TableName).RowCount
                    ' Reset for each row so a value from the previous row can never carry over.
                    FiledValue = ""

                    '获取要校验的区域内容
                    If Range(FieldName).Cells(a - 1, 0).Value Is Nothing Then
                        FiledValue = ""
                    Else
                        If DataType = "日期型" Then
                            If Range(FieldName).Cells(a - 1, 0).Value.ToString <> "" Then
                                If Range(FieldName).Cells(a - 1, 0).ValueType = SpreadsheetGear.ValueType.Number Then
                                    FiledValue = Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FieldName).Cells(a - 1, 0).Value), "yyyy-MM-dd HH:mm:ss")
                                Else
                                    Try
                                        FiledValue = FormatDateTime(Range(FieldName).Cells(a - 1, 0).Value, DateFormat.GeneralDate)
                                    Catch ex As Exception
                                        FiledValue = Range(FieldName).Cells(a - 1, 0).Value.ToString
                                        StrList = FieldAlias & ": [" & FiledValue & "]" & Application.Current.Resources("C_Add094") & DataType & Application.Current.Resources("C_Add095")

                                        CType(Range(FieldName).Worksheet, IWorksheet).Select()
                                        Range(FieldName).Cells(a - 1, 0).Select()
                                        ' Inside the detail loop Exit For only leaves the row
                                        ' loop; the StrList check after that loop then ends the
                                        ' field loop.
                                        Exit For
                                    End Try
                                End If
                            Else
                                FiledValue = ""
                            End If
                        Else
                            FiledValue = Range(FieldName).Cells(a - 1, 0).Value
                        End If
                    End If

                    '校验数据类型
                    If DataType = "整数型" And IsNumeric(FiledValue) And FiledValue <> "" Then
                        ' Same decimal-point rejection as for main fields, applied to each detail
                        ' row.
                        If InStr(FiledValue, ".") > 0 Then
                            StrList = FieldAlias & ": [" & FiledValue & "]" & Application.Current.Resources("C_Add094") & DataType & Application.Current.Resources("C_Add095")
                            CType(Range(FieldName).Worksheet, IWorksheet).Select()
                            Range(FieldName).Cells(a - 1, 0).Select()
                            Exit For
                        End If
                    End If

                    If (DataType = "整数型" Or DataType = "小数型") And Not IsNumeric(FiledValue) And FiledValue <> "" Then
                        StrList = FieldAlias & ": [" & FiledValue & "]" & Application.Current.Resources("C_Add094") & DataType & Application.Current.Resources("C_Add095")
                        CType(Range(FieldName).Worksheet, IWorksheet).Select()
                        Range(FieldName).Cells(a - 1, 0).Select()
                        Exit For
                    End If

                    If DataType = "日期型" And FiledValue <> "" Then
                        If Not IsDate(FiledValue) Then
                            StrList = FieldAlias & ": [" & FiledValue & "]" & Application.Current.Resources("C_Add094") & DataType & Application.Current.Resources("C_Add095")
                            CType(Range(FieldName).Worksheet, IWorksheet).Select()
                            Range(FieldName).Cells(a - 1, 0).Select()
                            Exit For
                        End If
                    End If

                    '校验长度
                    If FiledValue.Length > FieldLength And (DataType = "日期型" Or DataType = "文本型") Then
                        StrList = "[" & FieldAlias & "]" & Application.Current.Resources("C_Add096") & FieldLength.ToString & Application.Current.Resources("C_Add097")
                        CType(Range(FieldName).Worksheet, IWorksheet).Select()
                        Range(FieldName).Cells(a - 1, 0).Select()
                        Exit For
                    End If

                    If (DataType = "整数型" Or DataType = "小数型") And IsNumeric(FiledValue) Then
                        If Len(CStr(CDbl(FiledValue))) > FieldLength Then
                            StrList = "[" & FieldAlias & "]" & Application.Current.Resources("C_Add096") & FieldLength.ToString & Application.Current.Resources("C_Add097")
                            CType(Range(FieldName).Worksheet, IWorksheet).Select()
                            Range(FieldName).Cells(a - 1, 0).Select()
                            Exit For
                        End If
                    End If
                Next
            End If

            ' This stops the outer loop after a detail-row failure, because the inner Exit For
            ' cannot.
            If StrList <> "" Then
                Exit For
            End If
        Next

        Finally
            ExcelView.ReleaseLock()
        End Try
        ' Returns either "" or the single failure message.
        Return StrList
    End Function


#End Region

#Region "系统函数"
    ''' <summary>
    ''' 设置可编辑或不可编辑属性
    ''' </summary>
    Private Function EditArea() As Boolean
        Dim DataType As String = ""
        Dim FieldName As String = ""
        Dim STaskField As String = ""
        Dim IsDynamic As Boolean

        '获取汇总表结构
        Try
            Dim dt = Ds.Tables("SYS_TABLEFIELD")
            ' Detaching RangeChanged keeps the lock, value and format changes below from running
            ' the change handler; it is reattached after the loop.
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            If IsWF = True Then
                ' In workflow mode the editable fields are limited to the comma-terminated names
                ' in this list.
                STaskField = GetTaskFieldList("Edit")
            End If

            '设置主表只读属性
            Dim M = From Row As System.Data.Wpf.Sqlite.DataRow In dt.Rows Where CBool(Row("ISEDIT"))

            ExcelView.GetLock()

            For r = 1 To M.Count

                DataType = M(r - 1)("DATATYPE").ToString
                FieldName = M(r - 1)("FIELDNAME").ToString
                IsDynamic = M(r - 1)("ISFC")

                ' A list containing "全部," falls through to the unrestricted branch, as does
                ' non-workflow mode. For example, with the list "Qty,Price," only Qty and Price
                ' are unlocked here.
                If IsWF = True And InStr(STaskField, "全部,") = 0 Then
                    If InStr(STaskField, FieldName & ",") > 0 Then
                        If M(r - 1)("TABLETYPE") = 1 Then
                            Range(FieldName).Locked = False
                        Else
                            Range(FieldName).Locked = False
                        End If

                        If DataType = "图片型" Then
                            ' The ";;;" number format hides any cell content, so picture fields
                            ' show no cell text.
                            Range(FieldName).NumberFormat = ";;;"
                        End If

                        ' Fields that hold a formula are locked again so the formula cannot be
                        ' overwritten, unless IsFC is True or the row's ISFC flag is set.
                        If IsFC = False And IsDynamic = False And Range(FieldName).HasFormula = True Then
                            Range(FieldName).Locked = True
                        End If
                    End If
                Else
                    If M(r - 1)("TABLETYPE") = 1 Then
                        Range(FieldName).Locked = False
                        ' For main-table fields, a text box on the active sheet with the same name
                        ' as the field also has its text unlocked.
                        If ExcelView.ActiveWorksheet.Shapes(FieldName) IsNot Nothing Then
                            If ExcelView.ActiveWorksheet.Shapes(FieldName).Type = SpreadsheetGear.Shapes.ShapeType.TextBox Then
                                ExcelView.ActiveWorksheet.Shapes(FieldName).TextFrame.LockText = False
                            End If
                        End If
                    Else
                        Range(FieldName).Locked = False
                    End If

                    If DataType = "图片型" Then
                        ' Outside the workflow restriction, picture fields get the marker text
                        ' "图片区域," plus the field name, hidden by the number format on the next
                        ' line.
                        Range(FieldName).Value = "图片区域," & FieldName
                        Range(FieldName).NumberFormat = ";;;"
                    End If

                    If IsFC = False And IsDynamic = False And Range(FieldName).HasFormula = True Then
                        Range(FieldName).Locked = True
                    End If
                End If
            Next

            ' The lock is released before the handler is reattached; the catch does the same on
            ' failure.
            ExcelView.ReleaseLock()
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            EditArea = True
        Catch ex As Exception
            ' A field name with no matching range name makes Range fail with this message.
            ' FieldName then holds the field being processed, which the message names.
            If InStr(ex.Message, "Invalid range reference") > 0 Then
                C1.WPF.C1MessageBox.Show("模板格式中不存在[" & FieldName & "]别名，请管理员重新保存管理数据表！", KBModule.MsgT3 & "E2051")
            Else
                C1.WPF.C1MessageBox.Show(ex.Message, KBModule.MsgT3 & "E2051")
            End If

            ' The failure may happen before GetLock, so the lock is released only when it is held.
            If ExcelView.ActiveWorkbookSet.HasLock = True Then
                ExcelView.ReleaseLock()
            End If
            ' Removing before adding leaves exactly one subscription, whether or not the handler
            ' was detached before the failure.
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            ' Callers get False after the message has been shown.
            EditArea = False
        End Try
    End Function

    ''' <summary>
    ''' 设置单元格默认下拉值
    ''' </summary>
    Private Function DIMArea() As Boolean
        ' Fills defaults and drop-down lists for fields whose DIMID is set (not "" or "无"), under the same
        ' workflow edit-list rule as EditArea: defaults go into the empty fields of a new record, and
        ' of a step's own fields. Returns False after showing a message on failure.
        Dim STaskField As String = ""
        Dim FieldName As String = ""
        Dim DIMName As String = ""

        Try
            Dim dt = Ds.Tables("SYS_TABLEFIELD")
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            If IsWF = True Then
                STaskField = GetTaskFieldList("Edit")
            End If

            ' Rows with a DIMID that starts with "下拉" get a drop-down list; any other DIMID gets a
            ' default value.
            Dim M = From Row As System.Data.Wpf.Sqlite.DataRow In dt.Rows Where Row("DIMID") <> "无" AndAlso Row("DIMID") <> ""
            ExcelView.GetLock()

            For r = 1 To M.Count
                DIMName = M(r - 1)("DIMID").ToString
                FieldName = M(r - 1)("FIELDNAME").ToString
                If IsWF = True And InStr(STaskField, "全部,") = 0 Then
                    If InStr(STaskField, FieldName & ",") > 0 Then
                        ' Within a step's own fields a default is written whether or not the
                        ' record is new, as long as the first cell is empty.
                        If Range(FieldName).Cells(0, 0).Value Is Nothing AndAlso Left(DIMName, 2) <> "下拉" Then
                            ' The number format is saved and restored so writing the default does
                            ' not change how the cell is displayed.
                            Dim sFormat = Range(FieldName).NumberFormat
                            Range(FieldName).Value = GetDIMValue(DIMName)
                            Range(FieldName).NumberFormat = sFormat
                        ElseIf Left(DIMName, 2) = "下拉" Then
                            ' The old validation is deleted before Add, so the new list replaces
                            ' any earlier rule instead of conflicting with it.
                            Range(FieldName).Validation.Delete()
                            With Range(FieldName).Validation
                                ' GetDIMValue supplies the list source, and ShowError makes the
                                ' sheet reject entries outside that list.
                                .Add(SpreadsheetGear.ValidationType.List, , , GetDIMValue(DIMName), "")
                                .ShowError = True
                            End With
                        End If
                    End If
                Else
                    ' Outside a step's own fields a default is for a new record only: an emptied
                    ' field of a saved record stays empty.
                    If Range(FieldName).Cells(0, 0).Value Is Nothing AndAlso Left(DIMName, 2) <> "下拉" AndAlso ID = "" Then
                        Dim sFormat = Range(FieldName).NumberFormat
                        Range(FieldName).Value = GetDIMValue(DIMName)
                        Range(FieldName).NumberFormat = sFormat
                    ElseIf Left(DIMName, 2) = "下拉" Then
                        Range(FieldName).Validation.Delete()
                        With Range(FieldName).Validation
                            .Add(SpreadsheetGear.ValidationType.List, , , GetDIMValue(DIMName), "")
                            .ShowError = True
                        End With
                    End If
                End If
            Next

            ExcelView.ReleaseLock()
            ' The handler is reattached only after the lock is released, the same order as in
            ' EditArea.
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        Catch ex As Exception
            ' Same missing-name detection as EditArea, reported under its own error code.
            If InStr(ex.Message, "Invalid range reference") > 0 Then
                C1.WPF.C1MessageBox.Show("模板中没有[" & FieldName & "]别名，请重新保存管理数据表！", KBModule.MsgT3 & "E2090")
            Else
                C1.WPF.C1MessageBox.Show(ex.Message, KBModule.MsgT3 & "E2090")
            End If
            If ExcelView.ActiveWorkbookSet.HasLock = True Then
                ExcelView.ReleaseLock()
            End If
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            DIMArea = False
            ' Exit Function skips the True assignment below, so a failure returns False.
            Exit Function
        End Try

        ' Reached only when every matching field has been processed without an exception.
        DIMArea = True
    End Function

#End Region

End Class
