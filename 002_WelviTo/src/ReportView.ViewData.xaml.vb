' Fills the spreadsheet view from the tables in Ds, driven by the table list in SYS_TABLE, and
' returns True when the fill finishes and False when an exception stops it. Type 1 tables write
' their first row into named single cells. Type 2 tables write one row per record and insert
' template rows when the named range is too short. Type 4 tables place values by the F_X/F_Y
' coordinates of each record. Image fields become pictures or file links, and every embedded
' picture is also added to SYS_IMAGE. The RangeChanged handler stays detached and calculation may
' stay manual until the fill ends, when both are restored and merging, hyperlinks and file views
' are applied.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF
Imports C1.WPF.Localization
Imports C1.WPF.TileView
Imports Raldarix
Imports CellType = SpreadsheetGear.CellType
Imports CellFlags = SpreadsheetGear.CellFlags
Imports TabAlignment = SpreadsheetGear.TabAlignment
Imports C1.WPF.DataGrid
Imports Norritia.Flow
Imports System.Collections.ObjectModel
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Windows.Controls
Imports SpreadsheetGear
Imports SpreadsheetGear.Data
Imports C1.WPF.Excel
Imports System.Data.Wpf.Sqlite
Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' 报表管理
''' </summary>
Partial Public Class ReportView
    Inherits UserControl

    ''' <summary>
    ''' 报表数据
    ''' </summary>
    Private Function ViewData() As Boolean
        ' Holds the column being processed, so the error message in the Catch block can name the
        ' field whose named range failed.
        Dim Field As String = ""
        '表数据
        Dim aDt = Ds.Tables("SYS_TABLE")
        '表字段
        Dim aFiel = Ds.Tables("SYS_TABLEFIELD")
        ' Detaching the change handler keeps the many cell writes below from being handled as user
        ' edits; it is attached again only on the successful path at the end.
        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        ' The starting sheet is read under the workbook lock, so the Catch block can return to it
        ' if a type 4 table has switched the active sheet.
        ExcelView.GetLock()
        Dim StartSheet As ISheet = ExcelView.ActiveSheet
        ExcelView.ReleaseLock()
        Try
            ' WFEF is cleared first so a list left over from an earlier workflow load cannot grant
            ' edit rights outside workflow mode.
            WFEF = ""
            If IsWF = True Then
                '判断它的可写字段是表格类型，areaid，fieldname
                WFEF = GetTaskFieldList("Edit")
            End If
            ' The loop is one-based, so each row is read as aDt.Rows(k - 1); one SYS_TABLE row can
            ' match at most one of the TABLETYPE branches 1, 2 and 4.
            For k = 1 To aDt.Rows.Count
                ' Type 1 is a single-record table, and only its first row (Rows(0)) is shown.
                If aDt.Rows(k - 1)("TABLETYPE") = 1 Then
                    Dim Dt As DataTable = Ds.Tables(aDt.Rows(k - 1)("TABLENAME").ToString)
                    '空表
                    If Dt.Rows.Count = 0 Then
                        ' An empty main table ends the load early with True: with no TDID the user
                        ' is warned and the view closes, otherwise only ID is cleared.
                        If TDID = "" Then
                            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add045"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                            CloseView()
                            Return True
                        Else
                            ID = ""
                            Return True
                        End If
                    End If
                    ' A workflow view whose record has an empty WFID drops back to normal editing:
                    ' the workflow buttons are hidden, EditArea is called, and the change handler
                    ' is removed again so it stays detached during the fill.
                    If Dt.Rows.Count > 0 AndAlso (IsWF And Dt.Rows(0)("WFID") = "") Then
                        IsWF = False
                        B_Back.Visibility = Visibility.Collapsed
                        B_Submit.Visibility = Visibility.Collapsed
                        B_Prog.Visibility = Visibility.Collapsed
                        EditArea()
                        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                    End If
                    ' This lock spans all column writes for the record and is released after the
                    ' column loop.
                    ExcelView.GetLock()
                    For i = 1 To Dt.Columns.Count
                        Field = Dt.Columns(i - 1).ColumnName
                        ' The field's settings come from the first SYS_TABLEFIELD row with the
                        ' same FIELDNAME; a field with no entry is treated as not overwriting
                        ' formulas (IsF False) and as data type 0.
                        Dim Lq = From Person In aFiel.Rows Where Person("FIELDNAME") = Field
                        Dim IsF As Boolean
                        Dim Datatype As Integer
                        If Lq.Count > 0 Then
                            IsF = Lq(0)("ISFC")
                            Datatype = Lq(0)("DATATYPEID")
                        Else
                            IsF = False
                            Datatype = 0
                        End If
                        ' Only columns prefixed "F_" map to named ranges; other columns, such as
                        ' WFID, are never written to the sheet.
                        If Left(Field, 2) = "F_" AndAlso Not IsNothing(Dt.Rows(0)(Field)) AndAlso Not IsDBNull(Dt.Rows(0)(Field)) Then
                            ' A non-binary value in an image field is a file name: it is stored in
                            ' the cell, hidden by the ";;;" format, and passed to FileImg with row
                            ' offset 0.
                            If ImgList.Contains(Field) And Not Dt.Rows(0)(Field).GetType.ToString = "System.Byte[]" Then
                                If Dt.Rows(0)(Field) IsNot Nothing Then
                                    FileName = CType(Dt.Rows(0)(Field), String)
                                    Range(Field).Cells(0, 0).Value = FileName
                                    Range(Field).Cells(0, 0).NumberFormat = ";;;"
                                    FileImg(ExcelView.ActiveWorkbook, Range, Field, "FI", FileName, 0, Ds.Tables("SYS_IMAGE"), TYPE, IsWF, WFEF, IsProtect)
                                End If
                            ElseIf ImgList.Contains(Field) And Dt.Rows(0)(Field).GetType.ToString = "System.Byte[]" Then
                                '图片
                                Dim Fs() As Byte = CType(Dt.Rows(0)(Field), Byte())
                                ' The picture is inset 1.5 points from the cell's top-left corner
                                ' and made 2 points smaller in each direction, so it sits inside
                                ' the cell borders.
                                Dim p1, p2, p3, p4 As Double
                                p1 = Range(Field).Worksheet.WindowInfo.ColumnToPoints(Range(Field).Column) + 1.5
                                p2 = Range(Field).Worksheet.WindowInfo.RowToPoints(Range(Field).Row) + 1.5
                                p3 = Range(Field).Width - 2
                                p4 = Range(Field).Height - 2
                                Try
                                    Dim Sh As IShape
                                    ' When TYPE is "3" the picture keeps the shape's default lock
                                    ' state. Otherwise it copies the cell's Locked flag, but in
                                    ' workflow mode only for fields in the edit list or when the
                                    ' list holds "全部".
                                    If TYPE <> "3" Then
                                        Sh = Range(Field).Worksheet.Shapes.AddPicture(Fs, p1, p2, p3, p4)
                                        If IsWF Then
                                            '仅可写字段
                                            If InStr(WFEF, Field & ",") > 0 Or InStr(WFEF, "全部") > 0 Then
                                                Sh.Locked = Range(Field).Cells(0, 0).Locked
                                            End If
                                        Else
                                            Sh.Locked = Range(Field).Cells(0, 0).Locked
                                        End If
                                    Else
                                        Sh = Range(Field).Worksheet.Shapes.AddPicture(Fs, p1, p2, p3, p4)
                                    End If
                                    ' A new GUID names the shape, and that name is written into
                                    ' the hidden cell and into SYS_IMAGE.FILEID, which ties cell,
                                    ' shape and image bytes together.
                                    Sh.Name = Guid.NewGuid.ToString
                                    Range(Field).Cells(0, 0).Value = Sh.Name
                                    Range(Field).Cells(0, 0).NumberFormat = ";;;"
                                    ' Every embedded picture gets a SYS_IMAGE row holding its
                                    ' bytes. Any failure while adding the picture is swallowed, so
                                    ' that field is simply left without an image.
                                    Dim Dr As DataRow = Ds.Tables("SYS_IMAGE").NewRow
                                    Dr("FILEID") = Sh.Name
                                    Dr("FIELDNAME") = Field
                                    Dr("IMGDATA") = Fs
                                    Ds.Tables("SYS_IMAGE").Rows.Add(Dr)
                                Catch ex As Exception
                                End Try
                            Else
                                ' A cell holding a formula is overwritten only when the view-wide
                                ' IsFC flag or the field's own ISFC flag is set; otherwise the
                                ' template formula is kept.
                                If Range(Field).Cells(0, 0).HasFormula = False Or IsFC = True Or IsF = True Then
                                    If Dt.Rows(0)(Field) IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(0)(Field)) Then
                                        ' Date fields (DATATYPEID 3) are written as "yyyy-MM-dd
                                        ' HH:mm:ss" text with set placeholder dates removed. For
                                        ' example, 1900-01-01 00:00:00 becomes an empty string,
                                        ' and 1899-12-31 13:30:00 becomes " 13:30:00".
                                        If Datatype = 3 AndAlso IsDate(Dt.Rows(0)(Field)) Then
                                            ' The template's number format is saved before the
                                            ' write and put back afterwards, so the cell keeps its
                                            ' original display format.
                                            Dim NF As String = Range(Field).Cells(0, 0).NumberFormat
                                            Range(Field).Cells(0, 0).Value = Replace(Replace(Format(CDate(Dt.Rows(0)(Field)), "yyyy-MM-dd HH:mm:ss"), "1900-01-01 00:00:00", ""), "1899-12-31", "")
                                            Range(Field).Cells(0, 0).NumberFormat = NF
                                        Else
                                            Range(Field).Cells(0, 0).Value = Dt.Rows(0)(Field)
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf Left(Field, 2) = "F_" AndAlso Range(Field).Cells(0, 0).HasFormula = False _
                            AndAlso Range(Field).NumberFormat <> ";;;" Then
                            ' An F_ field with no value is cleared, unless its cell holds a
                            ' formula or its range is hidden with ";;;" (image and file cells), so
                            ' template text is not shown as data.
                            Range(Field).Cells(0, 0).Value = ""
                        End If
                    Next
                    ' Releases the lock taken before the column loop.
                    ExcelView.ReleaseLock()
                End If
                ' Type 2 is a list table: record i goes to row i - 1 of each field's named range,
                ' and the table's own named range (Tn) sets how many rows are available.
                If aDt.Rows(k - 1)("TABLETYPE") = 2 Then
                    Dim DT As DataTable
                    Dim Tn, Ts As String
                    Tn = aDt.Rows(k - 1)("TABLENAME").ToString
                    Ts = aDt.Rows(k - 1)("TABLESHEET").ToString
                    DT = Ds.Tables(aDt.Rows(k - 1)("TABLENAME"))
                    ExcelView.GetLock()
                    ' Extra rows are inserted inside the range, before its last row, so the named
                    ' ranges grow with them. For example, a range at zero-based row 4 with 3 rows
                    ' and 5 records gives Stemp "7:8", so two rows are inserted and the range
                    ' stretches to 5 rows.
                    If DT.Rows.Count > Range(Tn).RowCount Then
                        Dim Stemp As String
                        Dim n, r1, r2 As Integer
                        ' This nested lock is released at the end of the block; the outer lock
                        ' from the line above is released after all values are written.
                        ExcelView.GetLock()
                        ' Calculation stays manual while rows are inserted and filled, and is
                        ' switched back to automatic with a full recalculation at the end of the
                        ' method.
                        ExcelView.ActiveWorkbookSet.Calculation = Calculation.Manual
                        n = Range(Tn).RowCount
                        r1 = Range(Tn).Row
                        r2 = r1 + n
                        Stemp = r2.ToString & ":" & (DT.Rows.Count + r1 - 1).ToString
                        ' UnMerge is called with True before the insert and copy, and with False
                        ' after them, using the same MaList.
                        UnMerge(True, Workbook, MaList)
                        ExcelView.ActiveWorkbook.Worksheets(Ts).Range(Stemp).EntireRow.Insert(InsertShiftDirection.Down)
                        ' The range's current last row, now pushed below the inserted block, is
                        ' copied with everything onto the new rows so they get the template's
                        ' formats and formulas.
                        ExcelView.ActiveWorkbook.Worksheets(Ts).Range(Tn).Cells(ExcelView.ActiveWorkbook.Worksheets(Ts).Range(Tn).RowCount - 1, 0).EntireRow.Copy(ExcelView.ActiveWorkbook.Worksheets(Ts).Range(Stemp).EntireRow, PasteType.All, PasteOperation.None, False, False)
                        UnMerge(False, Workbook, MaList)
                        ' SpecialCells receives the inserted rows shifted down by one row,
                        ' together with the table name and the "DConst" and "Clear" arguments.
                        SpecialCells(ExcelView.ActiveWorkbook.Worksheets(Ts).Range(Stemp).Offset(1, 0).EntireRow, Tn, "DConst", "Clear", MbList, ExcelView.ActiveWorkbook)
                        ExcelView.ReleaseLock()
                    End If
                    For j = 1 To DT.Columns.Count
                        Field = DT.Columns(j - 1).ColumnName
                        Dim Lq = From Person In aFiel.Rows Where Person("FIELDNAME") = Field
                        Dim IsF As Boolean
                        Dim Datatype As Integer
                        If Lq.Count > 0 Then
                            IsF = Lq(0)("ISFC")
                            Datatype = Lq(0)("DATATYPEID")
                        Else
                            IsF = False
                            Datatype = 0
                        End If
                        ' Columns are the outer loop and records the inner loop, so the field
                        ' settings are looked up once per column, not once per cell.
                        For i = 1 To DT.Rows.Count
                            If Left(Field, 2) = "F_" AndAlso Not IsNothing(DT.Rows(i - 1)(Field)) AndAlso Not IsDBNull(DT.Rows(i - 1)(Field)) Then
                                If ImgList.Contains(Field) And Not DT.Rows(i - 1)(Field).GetType.ToString = "System.Byte[]" Then
                                    If DT.Rows(i - 1)(Field) IsNot Nothing Then
                                        FileName = CType(DT.Rows(i - 1)(Field), String)
                                        Range(Field).Cells(i - 1, 0).Value = FileName
                                        Range(Field).Cells(i - 1, 0).NumberFormat = ";;;"
                                        ' The row index i - 1 lets FileImg place the file for this
                                        ' record on the matching row.
                                        FileImg(ExcelView.ActiveWorkbook, Range, Field, "FI", FileName, i - 1, Ds.Tables("SYS_IMAGE"), TYPE, IsWF, WFEF, IsProtect)
                                    End If
                                ElseIf ImgList.Contains(Field) And DT.Rows(i - 1)(Field).GetType.ToString = "System.Byte[]" Then
                                    '图片
                                    Dim p1, p2, p3, p4 As Double
                                    Dim Fs() As Byte = CType(DT.Rows(i - 1)(Field), Byte())
                                    ' Position and height come from the record's own cell, but the
                                    ' width comes from the whole field range, which assumes the
                                    ' field range is one column wide.
                                    p1 = Range(Field).Worksheet.WindowInfo.ColumnToPoints(Range(Field).Cells(i - 1, 0).Column) + 1.5
                                    p2 = Range(Field).Worksheet.WindowInfo.RowToPoints(Range(Field).Cells(i - 1, 0).Row) + 1.5
                                    p3 = Range(Field).Width - 2
                                    p4 = Range(Field).Cells(i - 1, 0).Height - 2
                                    Try
                                        Dim Sh As IShape
                                        If TYPE <> "3" Then
                                            Sh = Range(Field).Worksheet.Shapes.AddPicture(Fs, p1, p2, p3, p4)
                                            If IsWF Then
                                                '仅可写字段
                                                If InStr(WFEF, Field & ",") > 0 Or InStr(WFEF, "全部") > 0 Then
                                                    Sh.Locked = Range(Field).Cells(i - 1, 0).Locked
                                                End If
                                            Else
                                                Sh.Locked = Range(Field).Cells(i - 1, 0).Locked
                                            End If
                                        Else
                                            Sh = Range(Field).Worksheet.Shapes.AddPicture(Fs, p1, p2, p3, p4)
                                        End If
                                        Sh.Name = Guid.NewGuid.ToString
                                        Range(Field).Cells(i - 1, 0).Value = Sh.Name
                                        Range(Field).Cells(i - 1, 0).NumberFormat = ";;;"
                                        Dim Dr As DataRow = Ds.Tables("SYS_IMAGE").NewRow
                                        Dr("FILEID") = Sh.Name
                                        Dr("FIELDNAME") = Field
                                        Dr("IMGDATA") = Fs
                                        Ds.Tables("SYS_IMAGE").Rows.Add(Dr)
                                    Catch ex As Exception
                                    End Try
                                Else
                                    ' Unlike type 1, there is no null check here, because the
                                    ' enclosing condition already excludes Nothing and DBNull.
                                    If Range(Field).Cells(i - 1, 0).HasFormula = False Or IsFC = True Or IsF = True Then
                                        If Datatype = 3 AndAlso IsDate(DT.Rows(i - 1)(Field)) Then
                                            Dim NF As String = Range(Field).Cells(i - 1, 0).NumberFormat
                                            Range(Field).Cells(i - 1, 0).Value = Replace(Replace(Format(CDate(DT.Rows(i - 1)(Field)), "yyyy-MM-dd HH:mm:ss"), "1900-01-01 00:00:00", ""), "1899-12-31", "")
                                            Range(Field).Cells(i - 1, 0).NumberFormat = NF
                                        Else
                                            Range(Field).Cells(i - 1, 0).Value = DT.Rows(i - 1)(Field)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ExcelView.ReleaseLock()
                    ' The running row count for each table is stored under the key Tn. An existing
                    ' entry is removed and re-added with the sum, so 3 earlier rows plus 5 records
                    ' gives 8.
                    If RowList.Contains(Tn) Then
                        Dim RL As Integer = RowList(Tn)
                        RowList.Remove(Tn)
                        RowList.Add(RL + DT.Rows.Count, Tn)
                    Else
                        RowList.Add(DT.Rows.Count, Tn)
                    End If
                End If
                ' Type 4 is a grid table: each record carries its own F_X column and F_Y row
                ' offsets inside the named area.
                If aDt.Rows(k - 1)("TABLETYPE") = 4 Then
                    Dim TID As String = aDt.Rows(k - 1)("TID").ToString
                    Dim DT As DataTable
                    Dim Tn, Ts As String
                    Tn = aDt.Rows(k - 1)("TABLENAME").ToString
                    Ts = aDt.Rows(k - 1)("TABLESHEET").ToString
                    DT = Ds.Tables(aDt.Rows(k - 1)("TABLENAME"))
                    ' The grid area is the field with AREAID "1" for this TID. If there is none,
                    ' Exit For stops all remaining SYS_TABLE rows, not only this table.
                    Dim q1 = From Person In Ds.Tables("SYS_TABLEFIELD").Rows Where Person("TID") = TID And Person("AREAID") = "1"
                    If q1.Count > 0 Then
                        Tn = q1(0)("FIELDNAME")
                    Else
                        Exit For
                    End If
                    ' F_Y is a zero-based row offset, so the area needs the largest offset plus
                    ' one rows; a largest F_Y of 9 needs 10 rows.
                    Dim Rn As Integer = DT.Rows.Max(Function(Row) Row("F_Y")) + 1
                    ExcelView.GetLock()
                    If Rn > Range(Tn).RowCount Then
                        Dim Stemp As String
                        Dim n, r1, r2 As Integer
                        Dim Sh As ISheet
                        ExcelView.GetLock()
                        ExcelView.ActiveWorkbookSet.Calculation = Calculation.Manual
                        n = Range(Tn).RowCount
                        r1 = Range(Tn).Row
                        r2 = r1 + n
                        Stemp = r2.ToString & ":" & (Rn + r1 - 1).ToString
                        Sh = ExcelView.ActiveSheet
                        ' The insert and copy go through Range, which points to the active
                        ' worksheet, so the target sheet is activated first. The previous sheet
                        ' and its Range are restored afterwards.
                        ExcelView.ActiveSheet = ExcelView.ActiveWorkbook.Sheets(Ts)
                        Range = ExcelView.ActiveWorksheet.Range
                        UnMerge(True, Workbook, MaList)
                        Range(Stemp).EntireRow.Insert(InsertShiftDirection.Down)
                        Range(Tn).Cells(Range(Tn).RowCount - 1, 0).EntireRow.Copy(Range(Stemp).EntireRow, PasteType.All, PasteOperation.None, False, False)
                        UnMerge(False, Workbook, MaList)
                        SpecialCells(Range(Stemp).Offset(1, 0).EntireRow, Tn, "DConst", "Clear", MbList, ExcelView.ActiveWorkbook)
                        ExcelView.ActiveSheet = Sh
                        Range = ExcelView.ActiveWorksheet.Range
                        ExcelView.ReleaseLock()
                    End If
                    ' This releases the lock taken before the size check, and a new lock is taken
                    ' for the write loop.
                    ExcelView.ReleaseLock()
                    ExcelView.GetLock()
                    For h = 1 To DT.Rows.Count
                        For j = 1 To DT.Columns.Count
                            Field = DT.Columns(j - 1).ColumnName
                            Dim Lq = From Person In aFiel.Rows Where Person("FIELDNAME") = Field
                            Dim IsF As Boolean
                            Dim Datatype As Integer
                            ' FIELDXY chooses the placement: 1 uses the record's row in the
                            ' field's first column, 2 uses its column in the first row, 3 uses
                            ' both, and 0 (an unknown field) writes nothing.
                            Dim Fxy As Integer
                            If Lq.Count > 0 Then
                                IsF = Lq(0)("ISFC")
                                Datatype = Lq(0)("DATATYPEID")
                                Fxy = Lq(0)("FIELDXY")
                            Else
                                IsF = False
                                Datatype = 0
                                Fxy = 0
                            End If
                            '单行
                            Dim Col, Row As Integer
                            Col = DT.Rows(h - 1)("F_X")
                            Row = DT.Rows(h - 1)("F_Y")
                            If Left(Field, 2) = "F_" AndAlso Not IsNothing(DT.Rows(h - 1)(Field)) AndAlso Not IsDBNull(DT.Rows(h - 1)(Field)) AndAlso Fxy = 1 Then
                                ' Writing to MergeArea fills the whole merged block around the
                                ' target cell. The formula check is also made on that block.
                                If Range(Field).Cells(Row, 0).MergeArea.HasFormula = False OrElse IsFC = True OrElse IsF = True Then
                                    Range(Field).Cells(Row, 0).MergeArea.Value = DT.Rows(h - 1)(Field)
                                End If
                            End If
                            If Left(Field, 2) = "F_" AndAlso Not IsNothing(DT.Rows(h - 1)(Field)) AndAlso Not IsDBNull(DT.Rows(h - 1)(Field)) AndAlso Fxy = 2 Then
                                If Range(Field).Cells(0, Col).MergeArea.HasFormula = False OrElse IsFC = True OrElse IsF = True Then
                                    Range(Field).Cells(0, Col).MergeArea.Value = DT.Rows(h - 1)(Field)
                                End If
                            End If
                            If Left(Field, 2) = "F_" AndAlso Not IsNothing(DT.Rows(h - 1)(Field)) AndAlso Not IsDBNull(DT.Rows(h - 1)(Field)) AndAlso Fxy = 3 Then
                                ' Placement 3 writes straight to the cell without checking for a
                                ' formula, so a formula there is always replaced.
                                Range(Field).Cells(Row, Col).Value = DT.Rows(h - 1)(Field)
                            End If
                        Next
                    Next
                    ExcelView.ReleaseLock()
                End If
            Next
        Catch ex As Exception
            ' A bad range reference means the template has no name for the current Field. The user
            ' is told that the template lacks this alias and asks an administrator to save the
            ' table management data again; other errors show the exception text.
            If InStr(ex.Message, "Invalid range reference") > 0 Then
                C1.WPF.C1MessageBox.Show("模板格式中不存在[" & Field & "]别名，请管理员重新保存管理数据表！", MsgT3 & "E2092", C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(ex.Message, MsgT3 & "E2092", C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            End If
            ExcelView.GetLock()
            ' After an error, the sheet that was active at the start is restored together with
            ' Range, since a type 4 block may have switched sheets before failing.
            If StartSheet IsNot Nothing AndAlso ExcelView.ActiveSheet IsNot StartSheet Then
                ExcelView.ActiveSheet = StartSheet
                Range = ExcelView.ActiveWorksheet.Range
            End If
            If ExcelView.ActiveWorkbookSet.Calculation = Calculation.Manual Then
                ExcelView.ActiveWorkbookSet.Calculation = Calculation.Automatic
            End If
            ' Locks can be nested several levels deep when the error occurs, so they are released
            ' until none remain.
            While ExcelView.ActiveWorkbookSet.HasLock
                ExcelView.ReleaseLock()
            End While
            ' The error path returns False without attaching RangeChanged again or running the
            ' merge, hyperlink and file-view steps below.
            Return False
        End Try
        ExcelView.GetLock()
        ' Calculation is still manual only if rows were inserted; in that case automatic mode is
        ' restored and the whole workbook is recalculated, so the copied formulas show current
        ' values.
        If ExcelView.ActiveWorkbookSet.Calculation = Calculation.Manual Then
            ExcelView.ActiveWorkbookSet.Calculation = Calculation.Automatic
            ExcelView.ActiveWorkbookSet.CalculateFull()
        End If
        ExcelView.ReleaseLock()
        ' MergeField runs after the recalculation and before RangeChanged is attached again, so
        ' its changes are not handled as user edits.
        MergeField(ExcelView.ActiveWorkbook, MbList)
        AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        SetHyperlink(False)
        SetFileView()
        Return True
    End Function
End Class
