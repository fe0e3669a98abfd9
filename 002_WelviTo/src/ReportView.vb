' Saves the contents of a spreadsheet form back to the database. Each table defined in SYS_TABLE,
' with its fields from SYS_TABLEFIELD, becomes SQL commands queued on CmdB, and one Execute call
' at the end runs them all. Cell values are read through Range by each field's or table's defined
' name, while the workbook view's lock is held, and are converted according to the field's
' DATATYPE. Master tables (type 1) get one UPDATE keyed by ID. Detail tables (type 2) and report
' tables (type 4) are deleted by ID and then re-inserted row by row or cell by cell. Any failure
' shows a message and returns False.
Imports C1.WPF.Extended
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear
Imports C1.WPF
Imports System.Windows
Imports Newtonsoft.Json.Linq
Imports C1.WPF.TileView
Imports SpreadsheetGear.Drawing
Imports System.Drawing
Imports System.Windows.Input
Imports C1.WPF.DataGrid

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

#Region "上传-更新数据-------------------"

    ''' <summary>
    ''' Returns True only when Execute reports no error message. A validation failure, an execution
    ''' error or an exception shows a message and returns False, and a stop before Execute runs no
    ''' statement at all. Msg only controls whether the success confirmation is shown. Every exit
    ''' path sets LoadPB.IsIndeterminate back to False and releases the workbook lock if it is still
    ''' held.
    ''' </summary>
    Private Function UpdateData(Msg As Boolean) As Boolean
        ' Each SYS_TABLE row supplies TID, TABLENAME, TABLETYPE, ISNOTSAVE, ISCONST and KEYTIPS.
        ' The main loop visits these rows in order, so commands are queued table by table in that
        ' same order.
        Dim DbTable As DataTable = Ds.Tables("SYS_TABLE") '前台定义的表集合
        ' Fields belong to a table through TID, and rows with ISNOTDATA True are neither read nor
        ' written. FIELDNAME serves both as the SQL column name and as the name passed to Range to
        ' find the cells that hold the value.
        Dim DbField As DataTable = Ds.Tables("SYS_TABLEFIELD") '前台定义的表字段集合

        ' These strings accumulate SQL text. FName holds a master table's UPDATE, V1 holds the
        ' column list of an INSERT and V2 holds the matching value list.
        Dim FName As String = ""
        Dim V1 As String = ""
        Dim V2 As String = ""
        Dim FL As String
        Dim FLABEL As String
        Dim DType As String
        Dim DLink As Boolean

        Try
            ' After this reset, everything below only appends TransactionItems to
            ' CmdB.Transaction. No statement is run until CmdB.Execute after the table loop, so an
            ' early Return False leaves the database unchanged.
            KBModule.ClearCmdB()
            KBModule.CmdB.CommandText = "A"
            KBModule.CmdB.CommandType = DbCommandType.Text
            ' The items gathered in CmdB.Transaction are run by the one Execute call after the
            ' loop, and the error it reports is handled once for the whole save.
            KBModule.CmdB.ExecuteType = DbExecuteType.Transaction
            ' The progress bar stays busy for the whole method, and every return path sets
            ' IsIndeterminate back to False.
            LoadPB.IsIndeterminate = True

            '1-主表类型 数据更新=============================================
            For j As Integer = 1 To DbTable.Rows.Count
                ' TABLETYPE selects the handling: 1 builds one UPDATE, 2 rewrites detail rows and
                ' 4 rewrites report cells. Rows with any other TABLETYPE queue nothing.
                If DbTable.Rows(j - 1)("TABLETYPE") = 1 Then '主表
                    Dim Tr As New TransactionItem
                    Dim Tfm As String = DbTable.Rows(j - 1)("TID").ToString '表ID
                    Dim Tfn As String = DbTable.Rows(j - 1)("TABLENAME").ToString '表名
                    ' The SET clause is built by appending "FIELD=...," pieces. The trailing comma
                    ' is absorbed by the audit columns appended after the field loop, so the
                    ' clause stays well formed even when no field is added.
                    FName = "UPDATE " & Tfn & " SET "
                    ' With ISNOTSAVE True no field is read and no lock is taken, yet the UPDATE is
                    ' still queued and only refreshes EUID, EUNAME and EDATE.
                    If DbTable.Rows(j - 1)("ISNOTSAVE") = False Then
                        ' The lock is held while cells are read and released after the field loop.
                        ' An exception in between goes to the Catch, which releases the lock if it
                        ' is still held.
                        ExcelView.GetLock()
                        For i = 1 To DbField.Rows.Count
                            If DbField.Rows(i - 1)("TID") = Tfm And DbField.Rows(i - 1)("ISNOTDATA") = False Then
                                Dim ImgData() As Byte  '指定一个Byte类型的数组,用来接收Buffer返回的流
                                Dim DbaV As String = ""
                                FL = DbField.Rows(i - 1)("FIELDNAME").ToString '定义的字段名
                                FLABEL = DbField.Rows(i - 1)("FIELDALIAS").ToString '定义的字段名
                                DType = DbField.Rows(i - 1)("DATATYPE").ToString '字段类型定义
                                Dim DBNULL As Boolean = False
                                Dim DToNum As Boolean = False
                                Dim DVX As Double
                                ' A date cell may hold a serial number or text. Numbers go through
                                ' the workbook's NumberToDateTime, and text goes through
                                ' FormatDateTime and is converted back to Date; text that is not a
                                ' date throws and ends in the Catch. Only a non-empty date adds a
                                ' parameter, and an empty one is written as null further down.
                                If DType = "日期型" Then
                                    If Range(FL).Cells(0, 0).Value IsNot Nothing Then
                                        If Range(FL).Cells(0, 0).Value.ToString <> "" Then
                                            Dim DateX As Date
                                            If Range(FL).Cells(0, 0).ValueType = ValueType.Number Then
                                                DateX = ExcelView.ActiveWorkbook.NumberToDateTime(Range(FL).Cells(0, 0).Value)
                                            Else
                                                DateX = FormatDateTime(Range(FL).Cells(0, 0).Value, DateFormat.GeneralDate)
                                            End If
                                            Tr.Parameters.AddWithValue("@" & FL, DateX)
                                        Else
                                            DBNULL = True
                                        End If
                                    Else
                                        DBNULL = True
                                    End If
                                ElseIf DType = "图片型" Then
                                    If Range(FL).Cells(0, 0).Value IsNot Nothing Then
                                        Dim DVr = From item In Ds.Tables("SYS_IMAGE").Rows
                                                  Where item("FILEID") = Range(FL).Cells(0, 0).MergeArea.Cells(0, 0).Value And item("FIELDNAME") = FL.ToString
                                        If DVr.Count > 0 Then
                                            ImgData = DVr(0)("IMGDATA") '将流返回给ImgData .Item(0)("IMGDATA") 为Sql里查找‘IMGDATA’字段所在的行信息
                                            Tr.Parameters.AddWithValue("@" & FL, ImgData)
                                        Else
                                            Tr.Parameters.AddWithValue("@" & FL, New Byte(0) {})
                                        End If
                                    Else
                                        Tr.Parameters.AddWithValue("@" & FL, New Byte(0) {})
                                    End If
                                ElseIf DType = "整数型" Or DType = "小数型" Then
                                    If Range(FL).Cells(0, 0).Value Is Nothing Then
                                        If IsWF = True Then
                                            If GetTaskFieldList("Edit").IndexOf(FL) <> -1 Then
                                                DVX = 0
                                            Else
                                                DToNum = True
                                            End If
                                        Else
                                            DVX = 0
                                        End If
                                    Else
                                        If Range(FL).Cells(0, 0).Value.ToString = "" Then
                                            If IsWF = True Then
                                                If GetTaskFieldList("Edit").IndexOf(FL) <> -1 Then
                                                    DVX = 0
                                                Else
                                                    DToNum = True
                                                End If
                                            Else
                                                DVX = 0
                                            End If
                                        Else
                                            DVX = Range(FL).Cells(0, 0).Value
                                        End If
                                    End If
                                    ' The parameter is added even when DToNum is True; the SET
                                    ' clause then simply does not refer to it.
                                    Tr.Parameters.AddWithValue("@" & FL, DVX)
                                ElseIf DType = "附件型" Then
                                    '--------2018-12-06----------------------------------------
                                    If Range(FL).Cells(0, 0).Hyperlinks.Count > 0 Then
                                        ' An attachment is stored as the first hyperlink's display
                                        ' text and its screen tip joined by "|". For example,
                                        ' display "a.doc" with tip "x" gives "a.doc|x". A cell
                                        ' without hyperlinks is cleared to ''.
                                        Dim DcV As String = Range(FL).Cells(0, 0).Hyperlinks(0).ScreenTip
                                        DbaV = Range(FL).Cells(0, 0).Hyperlinks(0).TextToDisplay & "|" & DcV
                                    Else
                                        DBNULL = True
                                    End If
                                    Tr.Parameters.AddWithValue("@" & FL, DbaV)
                                ElseIf DType = "附件图片型" Then
                                    ' Attachment pictures keep only the text before the first "|".
                                    ' For "p.png|tip", InStr gives 6, DposB becomes 5 and Mid
                                    ' returns "p.png". With no "|" the whole text is kept, and an
                                    ' empty cell (Nothing) is cleared to ''.
                                    If Range(FL).Cells(0, 0).Value Is Nothing Then
                                        DBNULL = True
                                    Else
                                        Dim DbV As String = Range(FL).Cells(0, 0).Value.ToString  '显示的文字
                                        Dim DposB As Integer = InStr(DbV, "|")
                                        If DposB = 0 Then
                                            DposB = DbV.Length
                                        Else
                                            DposB = DposB - 1
                                        End If
                                        DbaV = Mid(DbV, 1, DposB)
                                    End If
                                    Tr.Parameters.AddWithValue("@" & FL, DbaV.ToString)
                                Else
                                    ' Any other type is stored as the cell text, and an empty cell
                                    ' is cleared to ''.
                                    If Range(FL).Cells(0, 0).Value Is Nothing Then
                                        DBNULL = True
                                    Else
                                        DbaV = Range(FL).Cells(0, 0).Value.ToString
                                    End If
                                    Tr.Parameters.AddWithValue("@" & FL, DbaV.ToString)
                                End If

                                ' This resolves the SET piece. Empty date cells become null, other
                                ' empty cells become a literal '', and a filled value is
                                ' referenced as @FIELD unless DToNum excluded the field. Example:
                                ' NAME (text) filled and DUE (date) empty give
                                ' "NAME=@NAME,DUE=null,".
                                If DBNULL = True Then
                                    If DType <> "日期型" Then
                                        FName = FName & FL & "='',"
                                    Else
                                        FName = FName & FL & "=null,"
                                    End If
                                Else
                                    If DBNULL = False And DToNum = False Then
                                        FName = FName & FL & "=@" & FL & ","
                                    End If

                                End If

                            End If
                        Next
                        ExcelView.ReleaseLock()
                    End If
                    ' Continuing the example, the text becomes "UPDATE T SET
                    ' NAME=@NAME,DUE=null,EUID=@EUID,EUNAME=@EUNAME,EDATE=" followed by the
                    ' expression from GetDateTimeFormat and then " Where ID=@ID".
                    FName = FName & "EUID=@EUID,EUNAME=@EUNAME,EDATE=" & GetDateTimeFormat() & " Where ID=@ID"
                    Tr.Parameters.AddWithValue("@EUID", UUID)
                    Tr.Parameters.AddWithValue("@EUNAME", UserName)
                    ' ID ties the master row to its detail and report rows. The same @ID value
                    ' keys this UPDATE and the DELETE and INSERT statements further down.
                    Tr.Parameters.AddWithValue("@ID", ID)
                    Tr.CommandText = FName
                    Tr.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(Tr)
                End If

                '2-从表-更新================================================
                If DbTable.Rows(j - 1)("TABLETYPE") = 2 Then '从表
                    Dim Tfm As String = DbTable.Rows(j - 1)("TID").ToString '表ID
                    Dim Tfn As String = DbTable.Rows(j - 1)("TABLENAME").ToString '表名
                    ' ISCONST changes which cells mark a detail row as filled: in constant tables,
                    ' cells holding formulas do not count.
                    Dim Isconst As Boolean = DbTable.Rows(j - 1)("ISCONST") '是否常量
                    Dim DCount As Integer
                    ExcelView.GetLock()
                    ' Every row of the area named after the table is a candidate detail row, so
                    ' DCount is that area's row count. Each field's own named area is then read at
                    ' the same row index k - 1.
                    DCount = Range(Tfn).RowCount
                    Dim Tr As New TransactionItem
                    ' Detail rows are replaced, not merged: all rows with this ID are deleted and
                    ' the filled rows are re-inserted. The DELETE is queued before the ISNOTSAVE
                    ' check, so with ISNOTSAVE True the table is emptied for this ID and nothing
                    ' is inserted.
                    Tr.CommandText = "DELETE FROM " & Tfn & " WHERE ID =@ID"
                    Tr.Parameters.AddWithValue("@ID", ID)
                    Tr.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(Tr)
                    If DbTable.Rows(j - 1)("ISNOTSAVE") = False Then 'False为保存
                        For k = 1 To DCount
                            ' Isch becomes True as soon as one field of the row holds content.
                            ' Only such rows are inserted, so blank grid rows are not saved.
                            Dim Isch As Boolean = False
                            ' Each row gets its own TransactionItem, so parameter names such as
                            ' @NAME can repeat from row to row without clashing.
                            Tr = New TransactionItem
                            Tr.Parameters.Clear()
                            V1 = "INSERT INTO " & Tfn & "("
                            V2 = ""

                            For i = 1 To DbField.Rows.Count
                                Dim ImgData() As Byte  '指定一个Byte类型的数组,用来接收Buffer返回的流
                                Dim DbaV As String = ""
                                If DbField.Rows(i - 1)("TID") = Tfm And DbField.Rows(i - 1)("ISNOTDATA") = False Then
                                    FL = DbField.Rows(i - 1)("FIELDNAME").ToString '定义的字段名
                                    FLABEL = DbField.Rows(i - 1)("FIELDALIAS").ToString '定义的字段名
                                    DType = DbField.Rows(i - 1)("DATATYPE").ToString '字段类型定义
                                    Dim DBNULL As Boolean = False
                                    Dim IsBool As Boolean = DbField.Rows(i - 1)("ISBOOL")
                                    Dim DToNum As Boolean = False
                                    ' The content test reads the top-left cell of the merge area,
                                    ' which must be non-empty and must not contain the "图片区域"
                                    ' (picture area) text. Boolean fields count only when CBool of
                                    ' the value is True, and CBool throws into the Catch on text
                                    ' it cannot convert. In constant tables, formula cells never
                                    ' count.
                                    If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                        If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString <> "" And InStr(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString, "图片区域") = 0 Then
                                            If Isconst = True Then
                                                If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).HasFormula = False Then
                                                    If IsBool = True Then
                                                        If CBool(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value) = True Then
                                                            Isch = True
                                                        End If
                                                    Else
                                                        Isch = True
                                                    End If
                                                End If
                                            Else
                                                If IsBool = True Then
                                                    If CBool(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value) = True Then
                                                        Isch = True
                                                    End If
                                                Else
                                                    Isch = True
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Detail dates are written into the SQL text as quoted
                                    ' 'yyyy-MM-dd HH:mm:ss' literals rather than as parameters,
                                    ' and empty cells give null. The number and text conversions
                                    ' match the master branch.
                                    If DType = "日期型" Then
                                        If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                            If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString <> "" Then
                                                Dim DateX As Date
                                                If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).ValueType = ValueType.Number Then
                                                    DateX = ExcelView.ActiveWorkbook.NumberToDateTime(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value)
                                                Else
                                                    DateX = FormatDateTime(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value, DateFormat.GeneralDate)
                                                End If
                                                V2 = V2 & "'" & Format(DateX, "yyyy-MM-dd HH:mm:ss") & "',"
                                            Else
                                                V2 = V2 & "null,"
                                            End If
                                        Else
                                            V2 = V2 & "null,"
                                        End If
                                    ElseIf DType = "图片型" Then

                                        ' Unlike the master branch, this SYS_IMAGE lookup matches
                                        ' FILEID only, not FIELDNAME. The parameter name also
                                        ' carries the row number, so field PIC on row 3 binds
                                        ' @PIC3.
                                        If Range(FL).Cells(k - 1, 0).Value IsNot Nothing Then
                                            Dim FormField As String = Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString

                                            Dim DVr = From item In Ds.Tables("SYS_IMAGE").Rows
                                                      Where item("FILEID") = FormField

                                            If DVr.Count > 0 Then
                                                ImgData = DVr(0)("IMGDATA") '将流返回给ImgData .Item(0)("IMGDATA") 为Sql里查找‘IMGDATA’字段所在的行信息
                                                Tr.Parameters.AddWithValue("@" & FL & k.ToString, ImgData)
                                            Else
                                                Tr.Parameters.AddWithValue("@" & FL & k.ToString, New Byte(0) {})
                                            End If
                                        Else
                                            Tr.Parameters.AddWithValue("@" & FL & k.ToString, New Byte(0) {})
                                        End If
                                        V2 = V2 & "@" & FL & k.ToString & ","
                                    ElseIf DType = "整数型" Or DType = "小数型" Then
                                        ' Numbers are inlined as DVX.ToString, with the same
                                        ' empty-cell and workflow rules as the master branch. A
                                        ' DToNum field adds no value here and no column further
                                        ' down, which keeps V1 and V2 aligned.
                                        Dim DVX As Double
                                        If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                            If IsWF = True Then
                                                If GetTaskFieldList("Edit").IndexOf(FL) <> -1 Then
                                                    DVX = 0
                                                Else
                                                    DToNum = True
                                                End If
                                            Else
                                                DVX = 0
                                            End If
                                        Else
                                            If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString = "" Then
                                                If IsWF = True Then
                                                    If GetTaskFieldList("Edit").IndexOf(FL) <> -1 Then
                                                        DVX = 0
                                                    Else
                                                        DToNum = True
                                                    End If
                                                Else
                                                    DVX = 0
                                                End If
                                            Else
                                                DVX = Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value
                                            End If

                                        End If
                                        If DToNum = False Then
                                            V2 = V2 & DVX.ToString & ","
                                        End If
                                    ElseIf DType = "附件型" Then
                                        ' This uses the same "display|tip" format as the master
                                        ' branch, but a cell without a hyperlink binds '' through
                                        ' the parameter instead of writing a literal.
                                        If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Hyperlinks.Count > 0 Then
                                            Dim DcV As String = Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Hyperlinks(0).ScreenTip
                                            DbaV = Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Hyperlinks(0).TextToDisplay & "|" & DcV

                                        Else
                                            DbaV = ""
                                        End If
                                        Tr.Parameters.AddWithValue("@" & FL, DbaV)
                                        V2 = V2 & "@" & FL & ","
                                    ElseIf DType = "附件图片型" Then
                                        ' Keeps the text before the first "|", as in the master
                                        ' branch; an empty cell binds ''.
                                        If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                            DbaV = ""
                                        Else
                                            Dim DbV As String = Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString  '显示的文字
                                            Dim DposB As Integer = InStr(DbV, "|")
                                            If DposB = 0 Then
                                                DposB = DbV.Length
                                            Else
                                                DposB = DposB - 1
                                            End If
                                            DbaV = Mid(DbV, 1, DposB)
                                        End If
                                        Tr.Parameters.AddWithValue("@" & FL, DbaV)
                                        V2 = V2 & "@" & FL & ","
                                    Else
                                        If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                            DbaV = ""
                                        Else
                                            DbaV = Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString
                                        End If
                                        Tr.Parameters.AddWithValue("@" & FL, DbaV.ToString)
                                        V2 = V2 & "@" & FL & ","
                                    End If

                                    ' DBNULL is never set in the detail branch, so every field
                                    ' except a DToNum one adds its column here, in the same order
                                    ' its value was appended to V2.
                                    If DBNULL = False And DToNum = False Then
                                        V1 = V1 & FL & ","
                                    End If
                                End If
                            Next
                            ' Example: NAME (text) and QTY holding 5 on grid row 2 give "INSERT
                            ' INTO D(NAME,QTY,ID,SEQ) VALUES(@NAME,5,@ID,2)". SEQ is the grid row
                            ' number k, so skipped blank rows leave gaps: rows 1 and 3 filled give
                            ' SEQ 1 and 3.
                            V1 = V1 & "ID,SEQ) VALUES(" & V2 & "@ID," & k.ToString & ")"
                            Tr.Parameters.AddWithValue("@ID", ID)
                            ' A row without content is dropped after its statement was built, and
                            ' its parameters go with the discarded TransactionItem.
                            If Isch = True Then
                                Tr.CommandText = V1
                                Tr.CommandType = DbCommandType.Text
                                CmdB.Transaction.Add(Tr)
                            End If
                        Next
                    End If
                    ExcelView.ReleaseLock()
                End If

                '3-报表类型 更新数据=====================================
                If DbTable.Rows(j - 1)("TABLETYPE") = 4 Then
                    ' Rpn is the workbook name of the report's data area, and Rpi numbers the
                    ' inserted cells for SEQ.
                    Dim Rpn As String = ""
                    Dim Rpi As Integer = 0

                    Dim Tfm As String = DbTable.Rows(j - 1)("TID").ToString '表ID
                    Dim Tfn As String = DbTable.Rows(j - 1)("TABLENAME").ToString '表名
                    Dim Isconst As Boolean = DbTable.Rows(j - 1)("ISCONST") '是否常量

                    ' The area name comes from the first SYS_TABLEFIELD row with FIELDXY 3
                    ' that belongs to this table.
                    Dim DrP = From Row In DbField.Rows Where Row("FIELDXY") = 3 And Row("TID") = Tfm
                    If DrP.Count > 0 Then
                        Rpn = DrP(0)("FIELDNAME")
                    End If
                    Dim DCountR As Integer
                    Dim DCountC As Integer

                    ExcelView.GetLock()
                    ' The area size is taken only when the workbook defines the name. Otherwise
                    ' both counts are 0, the cell loops do nothing and only the DELETE is queued.
                    If ExcelView.ActiveWorkbook.Names(Rpn) IsNot Nothing Then
                        DCountR = Range(Rpn).RowCount
                        DCountC = Range(Rpn).ColumnCount
                    Else
                        DCountR = 0
                        DCountC = 0
                    End If
                    ExcelView.ReleaseLock()
                    Dim Tr As New TransactionItem
                    ' As with detail tables, all report rows for this ID are deleted before the
                    ' cells are re-inserted. This DELETE is queued even when ISNOTSAVE is True.
                    Tr.CommandText = "DELETE FROM " & Tfn & " WHERE ID =@ID"
                    Tr.Parameters.AddWithValue("@ID", ID)
                    Tr.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(Tr)
                    ' The lock is taken again for the whole cell walk, and each validation exit
                    ' below releases it before returning.
                    ExcelView.GetLock()
                    If DbTable.Rows(j - 1)("ISNOTSAVE") = False Then
                        ' Cells are walked row by row and left to right within a row; k is the
                        ' 1-based row and k2 the 1-based column of the data area.
                        For k = 1 To DCountR
                            For k2 = 1 To DCountC
                                Dim Isch As Boolean = False
                                Tr = New TransactionItem
                                Tr.Parameters.Clear()
                                V1 = " INSERT INTO " & Tfn & "("
                                V2 = ""

                                ' A cell is saved when it has a value or lies in the first row or
                                ' first column of the area. So every cell of that first row and
                                ' first column is stored even when empty, and VB's Or evaluates
                                ' all three tests.
                                If Range(Rpn).Cells(k - 1, k2 - 1).Value IsNot Nothing Or _
                                k = 1 Or k2 = 1 Then
                                    Isch = True
                                    V1 = V1 & "F_X,F_Y,"
                                    ' F_X is the 0-based column and F_Y the 0-based row. For k = 2
                                    ' and k2 = 3, V2 starts as "2,1," to match the columns
                                    ' "F_X,F_Y,".
                                    V2 = k2 - 1 & "," & k - 1 & ","
                                    For i = 1 To DbField.Rows.Count
                                        If DbField.Rows(i - 1)("TID") = Tfm And DbField.Rows(i - 1)("ISNOTDATA") = False Then
                                            ' ISREQUIRED is checked here only for FIELDXY 1 and 2
                                            ' fields. An empty required header for the current row
                                            ' or column stops the save.
                                            DLink = DbField.Rows(i - 1)("ISREQUIRED")
                                            FL = DbField.Rows(i - 1)("FIELDNAME").ToString '定义的字段名
                                            DType = DbField.Rows(i - 1)("DATATYPE").ToString '字段类型定义
                                            ' FIELDXY says where a field's value comes from for
                                            ' cell (k, k2). With 1 it is row k of the first column
                                            ' of the field's area, with 2 it is column k2 of its
                                            ' first row, and with 3 it is the cell at (k, k2)
                                            ' itself.
                                            If DbField.Rows(i - 1)("FIELDXY") = 1 Then
                                                V1 = V1 & FL & ","
                                                ' When a required header is missing, the message is
                                                ' shown and the offending cell is selected. The lock
                                                ' is then released and the save is abandoned before
                                                ' Execute.
                                                If DLink And Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                                    LoadPB.IsIndeterminate = False
                                                    C1MessageBox.Show(Application.Current.Resources.Item("C_Add038"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                    Range(FL).Cells(k - 1, 0).Select()
                                                    If ExcelView.ActiveWorkbookSet.HasLock Then
                                                        ExcelView.ReleaseLock()
                                                    End If
                                                    Return False
                                                End If
                                                ' Report dates are bound as text. Numeric serials
                                                ' are formatted as 'yyyy-MM-dd HH:mm:ss', text that
                                                ' IsDate accepts is passed through FormatDateTime,
                                                ' and any other text aborts with the C_Add039
                                                ' message and selects that cell.
                                                If DType = "日期型" Then
                                                    If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                                        If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString <> "" Then
                                                            If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).ValueType = ValueType.Number Then
                                                                Tr.Parameters.AddWithValue("@" & FL, Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss"))
                                                                V2 = V2 & "@" & FL & ","
                                                            Else
                                                                If IsDate(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value) Then
                                                                    Tr.Parameters.AddWithValue("@" & FL, FormatDateTime(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value, DateFormat.GeneralDate).ToString)
                                                                    V2 = V2 & "@" & FL & ","
                                                                Else
                                                                    LoadPB.IsIndeterminate = False
                                                                    C1MessageBox.Show("[" & Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString & "]" & Application.Current.Resources.Item("C_Add039"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                                    Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Select()
                                                                    If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                        ExcelView.ReleaseLock()
                                                                    End If
                                                                    Return False
                                                                End If
                                                            End If
                                                        Else
                                                            V2 = V2 & "null,"
                                                        End If
                                                    Else
                                                        V2 = V2 & "null,"
                                                    End If
                                                ElseIf DType = "整数型" Or DType = "小数型" Then '20101027
                                                    ' Empty numbers are inlined as 0, with no workflow
                                                    ' exception in report tables. Non-empty text must
                                                    ' pass IsNumeric and is then bound via CDbl;
                                                    ' otherwise the save aborts with the C_Add040
                                                    ' message.
                                                    If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                                        V2 = V2 & "0,"
                                                    Else
                                                        If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString = "" Then
                                                            V2 = V2 & "0,"
                                                        Else
                                                            If IsNumeric(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value) Then
                                                                Tr.Parameters.AddWithValue("@" & FL, CDbl(Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value))
                                                                V2 = V2 & "@" & FL & ","
                                                            Else
                                                                LoadPB.IsIndeterminate = False
                                                                C1MessageBox.Show("[" & Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString & "]" & Application.Current.Resources.Item("C_Add040"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                                Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Select()
                                                                If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                    ExcelView.ReleaseLock()
                                                                End If
                                                                Return False
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    ' Other types bind the cell text, and an empty cell
                                                    ' is inlined as ''.
                                                    If Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                                        Tr.Parameters.AddWithValue("@" & FL, Range(FL).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString)
                                                        V2 = V2 & "@" & FL & ","
                                                    Else
                                                        V2 = V2 & "'',"
                                                    End If
                                                End If

                                            ElseIf DbField.Rows(i - 1)("FIELDXY") = 2 Then
                                                ' Mirrors the FIELDXY 1 case, but reads column k2 -
                                                ' 1 of the field's first row and selects that cell
                                                ' when a required value is missing.
                                                V1 = V1 & FL & ","
                                                If DLink And Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value Is Nothing Then
                                                    LoadPB.IsIndeterminate = False
                                                    C1MessageBox.Show(Application.Current.Resources.Item("C_Add038"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                    Range(FL).Cells(0, k2 - 1).Select()
                                                    If ExcelView.ActiveWorkbookSet.HasLock Then
                                                        ExcelView.ReleaseLock()
                                                    End If
                                                    Return False
                                                End If
                                                If DType = "日期型" Then
                                                    If Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                                        If Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value.ToString <> "" Then
                                                            If Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).ValueType = ValueType.Number Then
                                                                Tr.Parameters.AddWithValue("@" & FL, Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss"))
                                                                V2 = V2 & "@" & FL & ","
                                                            Else
                                                                If IsDate(Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value) Then
                                                                    Tr.Parameters.AddWithValue("@" & FL, FormatDateTime(Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value, DateFormat.GeneralDate).ToString)
                                                                    V2 = V2 & "@" & FL & ","
                                                                Else
                                                                    LoadPB.IsIndeterminate = False
                                                                    C1MessageBox.Show("[" & Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value.ToString & "]" & Application.Current.Resources.Item("C_Add039"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                                    Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Select()
                                                                    If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                        ExcelView.ReleaseLock()
                                                                    End If
                                                                    Return False
                                                                End If
                                                            End If
                                                        Else
                                                            V2 = V2 & "null,"
                                                        End If
                                                    Else
                                                        V2 = V2 & "null,"
                                                    End If
                                                ElseIf DType = "整数型" Or DType = "小数型" Then '20101027
                                                    If Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value Is Nothing Then
                                                        V2 = V2 & "0,"
                                                    Else
                                                        If Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value.ToString = "" Then
                                                            V2 = V2 & "0,"
                                                        Else
                                                            If IsNumeric(Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value) Then
                                                                Tr.Parameters.AddWithValue("@" & FL, CDbl(Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value))
                                                                V2 = V2 & "@" & FL & ","
                                                            Else
                                                                LoadPB.IsIndeterminate = False
                                                                C1MessageBox.Show("[" & Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value.ToString & "]" & Application.Current.Resources.Item("C_Add040"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                                Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Select()
                                                                If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                    ExcelView.ReleaseLock()
                                                                End If
                                                                Return False
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    If Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                                        Tr.Parameters.AddWithValue("@" & FL, Range(FL).Cells(0, k2 - 1).MergeArea.Cells(0, 0).Value.ToString)
                                                        V2 = V2 & "@" & FL & ","
                                                    Else
                                                        V2 = V2 & "'',"
                                                    End If
                                                End If

                                            ElseIf DbField.Rows(i - 1)("FIELDXY") = 3 Then
                                                ' Data cells are read directly at (k - 1, k2 - 1) of
                                                ' the field's area, without going through the merge
                                                ' area. They use the same conversions and abort
                                                ' messages as the header cases, but have no
                                                ' per-field ISREQUIRED check.
                                                V1 = V1 & FL & ","
                                                If DType = "日期型" Then
                                                    If Range(FL).Cells(k - 1, k2 - 1).Value IsNot Nothing Then
                                                        If Range(FL).Cells(k - 1, k2 - 1).Value.ToString <> "" Then
                                                            If Range(FL).Cells(k - 1, k2 - 1).ValueType = ValueType.Number Then
                                                                Tr.Parameters.AddWithValue("@" & FL, Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FL).Cells(k - 1, k2 - 1).Value), "yyyy-MM-dd HH:mm:ss"))
                                                                V2 = V2 & "@" & FL & ","
                                                            Else
                                                                If IsDate(Range(FL).Cells(k - 1, k2 - 1).Value) Then
                                                                    Tr.Parameters.AddWithValue("@" & FL, FormatDateTime(Range(FL).Cells(k - 1, k2 - 1).Value, DateFormat.GeneralDate).ToString)
                                                                    V2 = V2 & "@" & FL & ","
                                                                Else
                                                                    LoadPB.IsIndeterminate = False
                                                                    C1MessageBox.Show("[" & Range(FL).Cells(k - 1, k2 - 1).Value.ToString & "]" & Application.Current.Resources.Item("C_Add039"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                                    Range(FL).Cells(k - 1, k2 - 1).Select()
                                                                    If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                        ExcelView.ReleaseLock()
                                                                    End If
                                                                    Return False
                                                                End If
                                                            End If
                                                        Else
                                                            V2 = V2 & "null,"
                                                        End If
                                                    Else
                                                        V2 = V2 & "null,"
                                                    End If
                                                ElseIf DType = "整数型" Or DType = "小数型" Then '20101027
                                                    If Range(FL).Cells(k - 1, k2 - 1).Value Is Nothing Then
                                                        V2 = V2 & "0,"
                                                    Else
                                                        If Range(FL).Cells(k - 1, k2 - 1).Value.ToString = "" Then
                                                            V2 = V2 & "0,"
                                                        Else
                                                            If IsNumeric(Range(FL).Cells(k - 1, k2 - 1).Value) Then
                                                                Tr.Parameters.AddWithValue("@" & FL, CDbl(Range(FL).Cells(k - 1, k2 - 1).Value))
                                                                V2 = V2 & "@" & FL & ","
                                                            Else
                                                                LoadPB.IsIndeterminate = False
                                                                C1MessageBox.Show("[" & Range(FL).Cells(k - 1, k2 - 1).Value.ToString & "]" & Application.Current.Resources.Item("C_Add040"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                                                Range(FL).Cells(k - 1, k2 - 1).Select()
                                                                If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                    ExcelView.ReleaseLock()
                                                                End If
                                                                Return False
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    If Range(FL).Cells(k - 1, k2 - 1).Value IsNot Nothing Then
                                                        Tr.Parameters.AddWithValue("@" & FL, Range(FL).Cells(k - 1, k2 - 1).Value.ToString)
                                                        V2 = V2 & "@" & FL & ","
                                                    Else
                                                        V2 = V2 & "'',"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                Else
                                    ' This branch handles an empty cell outside the first row and
                                    ' column. If the area's FIELDXY 3 field is required, the save
                                    ' stops at this cell; otherwise the cell is skipped.
                                    If DrP.Count > 0 AndAlso CBool(DrP(0)("ISREQUIRED")) Then
                                        LoadPB.IsIndeterminate = False
                                        C1MessageBox.Show(Application.Current.Resources.Item("C_Add038"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                        Range(Rpn).Cells(k - 1, k2 - 1).Select()
                                        If ExcelView.ActiveWorkbookSet.HasLock Then
                                            ExcelView.ReleaseLock()
                                        End If
                                        Return False
                                    End If
                                    Isch = False
                                End If
                                If Isch = True Then
                                    ' Rpi counts saved cells only, so SEQ runs without gaps in
                                    ' walk order. In a 2 x 2 area with only the bottom-right cell
                                    ' empty, cells (1,1), (1,2) and (2,1) get SEQ 1, 2 and 3.
                                    Rpi = Rpi + 1
                                    V1 = V1 & "ID,SEQ) VALUES(" & V2 & "@ID," & Rpi.ToString & ")"
                                    Tr.Parameters.AddWithValue("@ID", ID)
                                    Tr.CommandText = V1
                                    Tr.CommandType = DbCommandType.Text
                                    CmdB.Transaction.Add(Tr)
                                End If
                            Next
                        Next
                    End If
                    ExcelView.ReleaseLock()
                End If
            Next
            ' All queued statements run here, and a failure comes back through ErrMsg rather than
            ' as an exception.
            Dim WI As DbCommandExecuteResult = CmdB.Execute
            If WI.ErrMsg <> "" Then
                '报错！
                If ExcelView.ActiveWorkbookSet.HasLock Then
                    ExcelView.ReleaseLock()
                End If
                LoadPB.IsIndeterminate = False
                '增加键值重复时的错误信息处理20160317
                If InStr(WI.ErrMsg, "UNIQUE constraint failed") > 0 Then
                    Dim Drp = From Row In DbTable.Rows Where Row("KEYTIPS") <> ""
                    For i As Integer = 1 To Drp.Count
                        If InStr(WI.ErrMsg, Drp(i - 1)("TABLENAME").ToString) > 0 Then
                            WI.ErrMsg = Drp(i - 1)("KEYTIPS")
                            Exit For
                        End If
                    Next
                    ' If no table tip replaced the message, it still contains the constraint
                    ' wording, and the C_Add043 resource text is shown instead. A replaced tip is
                    ' kept unless it contains that wording itself.
                    If InStr(WI.ErrMsg, "PRIMARY KEY") > 0 OrElse InStr(WI.ErrMsg, "UNIQUE constraint failed") > 0 Then
                        WI.ErrMsg = Application.Current.Resources.Item("C_Add043")
                    End If
                End If
                ' Execution errors are shown with code E2031 appended to MsgT3, and the save
                ' returns False.
                C1MessageBox.Show(WI.ErrMsg, MsgT3 + "E2031", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            Else
                LoadPB.IsIndeterminate = False
                ' Msg only controls this confirmation; the method returns True either way.
                If Msg = True Then
                    C1MessageBox.Show(Application.Current.Resources.Item("C_Add042"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                End If
            End If

        Catch ex As Exception
            ' Any exception lands here, including failed implicit conversions of cell values
            ' above. The lock is released if held and the message is shown with code E2030.
            If ExcelView.ActiveWorkbookSet.HasLock Then
                ExcelView.ReleaseLock()
            End If
            LoadPB.IsIndeterminate = False
            C1MessageBox.Show(ex.Message, MsgT3 + "E2030", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return False
        End Try
        ' Reached only after Execute reported an empty ErrMsg.
        Return True
    End Function


#End Region
End Class
