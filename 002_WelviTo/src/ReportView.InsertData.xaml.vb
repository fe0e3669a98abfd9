' Saves the report shown in the spreadsheet view. Its named cell ranges are turned into one batch
' of SQL commands, and CmdB executes that batch as a transaction. The table list in
' Ds.Tables("SYS_TABLE") is walked in order. A type 1 table gives one header row plus a lock row
' in SYS_REPORT_LOCK, a type 2 table gives one row per filled range row, and a type 4 table gives
' one row per grid cell keyed by F_X and F_Y. Field lists, data types and flags come from
' Ds.Tables("SYS_TABLEFIELD"), and each field is read from the workbook range named by its
' FIELDNAME. The shared ID links the tables: a type 1 table assigns it and later tables reuse it,
' and with TP set the rows go to empty table copies and ID is put back afterwards.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls
Imports SpreadsheetGear.Deployment
Imports Norritia.Flow
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear.Shapes
Imports System.Windows.Threading
Imports C1.WPF.DataGrid
Imports C1.WPF.SpellChecker.Editors
Imports System.Windows.Media.Animation
Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' 插入数据
    ''' </summary>
    Private Function InsertData(Msg As Boolean, TP As Boolean) As Boolean
        ' DtT lists the tables to save and DtF lists their fields. Both are the live DataTables of
        ' Ds, so the TEMPNAME values written below stay in Ds after this call.
        Dim DtT As DataTable = Ds.Tables("SYS_TABLE")
        Dim DtF As DataTable = Ds.Tables("SYS_TABLEFIELD")
        Dim sValue As String = ""
        Dim sSQL As String
        Dim sINSERT As String = ""
        ' DataID keeps ID as it was on entry, because handling a type 1 table overwrites ID. When
        ' TP is set, ID is restored from DataID just before the batch is executed.
        Dim DataID As String = ID
        Dim bReq As Boolean
        Try
            ' Every command below is only added to CmdB.Transaction. Nothing reaches the database
            ' until CmdB.Execute after the table loop, so any early Return False writes nothing.
            ClearCmdB()
            CmdB.CommandText = "A"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Transaction
            ' The bar stays indeterminate while the batch is built and run. Every exit path below,
            ' including the validation returns and the Catch, sets it back to False.
            LoadPB.IsIndeterminate = True
            ' Rows are processed in DataTable order, and the order matters. Type 2 and type 4
            ' tables read ID as it stands when their row is reached, so they carry the ID chosen
            ' for a type 1 table only if that table comes earlier in SYS_TABLE.
            For i As Integer = 1 To DtT.Rows.Count
                If DtT.Rows(i - 1).Item("TABLETYPE") = 1 Then
                    Dim TID As String = DtT.Rows(i - 1).Item("TID").ToString
                    Dim TN As String = DtT.Rows(i - 1).Item("TABLENAME").ToString
                    ' With TP, an empty copy named "[<TABLENAME>_<new guid>]" is created. WHERE
                    ' 1=2 is never true, so SELECT INTO copies the columns but no rows. The
                    ' brackets quote the hyphens of the GUID. The name is saved in TEMPNAME and
                    ' replaces TN, so the INSERT below targets the copy.
                    If TP Then
                        Dim tpName As String = "[" & TN & "_" & Guid.NewGuid().ToString & "]"
                        DtT.Rows(i - 1).Item("TEMPNAME") = tpName
                        Dim TRSql As New TransactionItem
                        TRSql.CommandText = "Select * INTO " & tpName & " FROM [" & TN & "] WHERE 1=2"
                        TRSql.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(TRSql)
                        TN = tpName
                    End If
                    ' Each type 1 table gets one INSERT item. sSQL collects the column names and
                    ' sValue the matching value expressions in the same field order, so every
                    ' branch that adds to one must add to the other.
                    Dim TRS As New TransactionItem
                    TRS.Parameters.Clear()
                    sValue = ""
                    sSQL = "INSERT INTO " & TN & "("
                    ' When ISNOTSAVE is True and TP is off, no field is read. The INSERT is still
                    ' queued, holding only the system columns added after the field loop.
                    If DtT.Rows(i - 1).Item("ISNOTSAVE") = False Or TP = True Then
                        ' The workbook lock is held while the field cells are read and is released
                        ' right after the field loop.
                        ExcelView.GetLock()
                        For j As Integer = 1 To DtF.Rows.Count
                            ' Only this table's fields (same TID) that hold data (ISNOTDATA False)
                            ' become columns. Each is read from the top-left cell of the range
                            ' named after the field.
                            If DtF.Rows(j - 1).Item("TID") = TID And DtF.Rows(j - 1).Item("ISNOTDATA") = False Then
                                Dim IB As Byte()
                                Dim sval As String = ""
                                Dim FN As String = DtF.Rows(j - 1).Item("FIELDNAME").ToString
                                Dim FA As String = DtF.Rows(j - 1).Item("FIELDALIAS").ToString
                                Dim DT As String = DtF.Rows(j - 1).Item("DATATYPE").ToString
                                Dim bNone As Boolean = False
                                Dim bNum As Boolean = False
                                Dim svoid() As String = Split(Range(FN).Cells(0, 0).Value, ",")
                                ' For date fields, a numeric cell is a serial number converted
                                ' through the workbook's own date system. Text goes through
                                ' FormatDateTime and is implicitly converted back to DateTime, so
                                ' text that is not a date throws and ends in the Catch.
                                If DT = "日期型" Then
                                    Dim ds1 As DateTime
                                    If Range(FN).Cells(0, 0).Value IsNot Nothing Then
                                        If Range(FN).Cells(0, 0).ValueType = ValueType.Number Then
                                            ds1 = ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(0, 0).Value)
                                            TRS.Parameters.AddWithValue("@" & FN, ds1)
                                        ElseIf Range(FN).Cells(0, 0).Value.ToString <> "" Then
                                            ds1 = FormatDateTime(Range(FN).Cells(0, 0).Value, vbGeneralDate)
                                            TRS.Parameters.AddWithValue("@" & FN, ds1)
                                        Else
                                            ' An empty date sets bNone. Unlike other types, the
                                            ' date column is then left out of the INSERT entirely
                                            ' rather than given ''.
                                            bNone = True
                                        End If
                                    Else
                                        bNone = True
                                    End If
                                ElseIf DT = "图片型" Then
                                    ' A picture cell holds a FILEID. The bytes come from the
                                    ' IMGDATA of the first SYS_IMAGE row with that FILEID.
                                    If Range(FN).Cells(0, 0).Value IsNot Nothing Then
                                        Dim DrsImage = From DrImg In Ds.Tables("SYS_IMAGE").Rows
                                                       Where DrImg("FILEID") = Range(FN).Cells(0, 0).Value.ToString
                                        If DrsImage.Count > 0 Then
                                            IB = DrsImage(0).Item("IMGDATA")
                                            TRS.Parameters.AddWithValue("@" & FN, IB)
                                        Else
                                            ' New Byte(0) {} has upper bound 0, so an unmatched or
                                            ' empty picture is stored as a one-element zero byte
                                            ' array rather than NULL.
                                            TRS.Parameters.AddWithValue("@" & FN, New Byte(0) {})
                                        End If
                                    Else
                                        TRS.Parameters.AddWithValue("@" & FN, New Byte(0) {})
                                    End If
                                ElseIf DT = "整数型" Or DT = "小数型" Then
                                    Dim dsNum As Double
                                    ' An empty number becomes 0. In a workflow (IsWF), a field
                                    ' missing from GetTaskFieldList("Edit") sets bNum instead, and
                                    ' its column is then dropped from the INSERT, so the table's
                                    ' own default applies.
                                    If Range(FN).Cells(0, 0).Value Is Nothing Then
                                        If IsWF Then
                                            If GetTaskFieldList("Edit").IndexOf(FN) <> -1 Then
                                                dsNum = 0
                                            Else
                                                bNum = True
                                            End If
                                        Else
                                            dsNum = 0
                                        End If
                                    ElseIf Range(FN).Cells(0, 0).Value.ToString = "" Then
                                        If IsWF Then
                                            If GetTaskFieldList("Edit").IndexOf(FN) <> -1 Then
                                                dsNum = 0
                                            Else
                                                bNum = True
                                            End If
                                        Else
                                            dsNum = 0
                                        End If
                                    Else
                                        ' A non-empty value is converted implicitly to Double, so
                                        ' non-numeric text throws into the Catch.
                                        dsNum = Range(FN).Cells(0, 0).Value
                                    End If
                                    ' The parameter is added even when bNum drops the column; the
                                    ' SQL text then simply never references it.
                                    TRS.Parameters.AddWithValue("@" & FN, dsNum)
                                ElseIf DT = "附件型" Then
                                    ' An attachment is stored as "display text|screen tip" of the
                                    ' cell's first hyperlink, e.g. "a.pdf|tip". Without a
                                    ' hyperlink, bNone is set and the column receives the literal
                                    ' ''.
                                    If Range(FN).Cells(0, 0).Hyperlinks.Count > 0 Then
                                        Dim myst As String = Range(FN).Cells(0, 0).Hyperlinks(0).ScreenTip
                                        sval = (Range(FN).Cells(0, 0).Hyperlinks(0).TextToDisplay) & "|" & myst
                                    Else
                                        bNone = True
                                    End If
                                    TRS.Parameters.AddWithValue("@" & FN, sval)
                                ElseIf DT = "附件图片型" Then
                                    If Range(FN).Cells(0, 0).Value Is Nothing Then
                                        bNone = True
                                    Else
                                        Dim Svals As String = Range(FN).Cells(0, 0).Value.ToString
                                        ' Only the text before the first "|" is kept. For
                                        ' "a.png|x", InStr gives 6, svNext becomes 5, and Mid
                                        ' returns "a.png". With no "|", InStr gives 0 and the
                                        ' whole text is kept.
                                        Dim svNext As Integer = InStr(Svals, "|")
                                        If svNext = 0 Then
                                            svNext = Svals.Length
                                        Else
                                            svNext -= 1
                                        End If
                                        sval = Mid(Svals, 1, svNext)
                                    End If
                                    TRS.Parameters.AddWithValue("@" & FN, sval.ToString)
                                Else
                                    ' Every other type is stored as the cell text. An empty cell
                                    ' sets bNone and becomes ''.
                                    If Range(FN).Cells(0, 0).Value Is Nothing Then
                                        bNone = True
                                    Else
                                        sval = Range(FN).Cells(0, 0).Value.ToString
                                    End If
                                    TRS.Parameters.AddWithValue("@" & FN, sval.ToString)

                                End If
                                ' An empty non-date value writes the literal '' in place of its
                                ' parameter, bNum omits the column, and anything else binds
                                ' @FIELDNAME. Each name and value ends in a comma, which the fixed
                                ' tail below relies on.
                                If bNone And DT <> "日期型" Then
                                    sSQL = sSQL & FN & ","
                                    sValue = sValue & "'',"
                                ElseIf Not bNone AndAlso Not bNum Then
                                    sSQL = sSQL & FN & ","
                                    sValue = sValue & "@" & FN & ","
                                End If
                            End If
                        Next
                        ExcelView.ReleaseLock()
                    End If
                    ' A fresh GUID is used unless RRID already names the record. If several type 1
                    ' tables run with RRID empty, each gets its own GUID and later tables see the
                    ' last one.
                    If RRID = "" Then
                        ID = System.Guid.NewGuid.ToString
                    Else
                        ID = RRID
                    End If
                    ' For fields A and B the text becomes "INSERT INTO
                    ' T(A,B,ID,WFID,CDATE,CUID,CDID,CUNAME)
                    ' VALUES(@A,@B,@ID,@WFID,<expr>,@CUID,@CDID,@CUNAME)". The CDATE expression
                    ' returned by GetDateTimeFormat is spliced in as SQL text, not bound.
                    sSQL = sSQL & "ID,WFID,CDATE,CUID,CDID,CUNAME) VALUES(" & sValue & "@ID,@WFID," & GetDateTimeFormat() & ",@CUID,@CDID,@CUNAME)"
                    TRS.Parameters.AddWithValue("@ID", ID)
                    TRS.Parameters.AddWithValue("@WFID", WFID)
                    TRS.Parameters.AddWithValue("@CUID", UUID)
                    TRS.Parameters.AddWithValue("@CDID", UserDeptID)
                    TRS.Parameters.AddWithValue("@CUNAME", UserName)
                    TRS.CommandText = sSQL

                    TRS.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(TRS)
                    ' Each type 1 table also queues a SYS_REPORT_LOCK row under a new LockID, with
                    ' RRID set to the ID just chosen and both time columns set to the same
                    ' expression. LockID keeps the last value generated.
                    LockID = Guid.NewGuid().ToString()
                    ' A new item is created because the header item is already in the batch with
                    ' its own parameters.
                    TRS = New TransactionItem
                    TRS.CommandText = "INSERT INTO SYS_REPORT_LOCK(LID,RID,RRID,UUID,USERNAME,LOCKTIME,LASTTIME) VALUES(@LID,@RID,@RRID,@UUID,@USERNAME," + GetDateTimeFormat() + "," + GetDateTimeFormat() + ");"
                    TRS.Parameters.AddWithValue("@LID", LockID)
                    TRS.Parameters.AddWithValue("@RID", RID)
                    TRS.Parameters.AddWithValue("@RRID", ID)
                    TRS.Parameters.AddWithValue("@UUID", UUID)
                    TRS.Parameters.AddWithValue("@USERNAME", UserName)
                    TRS.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(TRS)
                End If
                ' A type 2 table is a row list. The workbook range named after the table gives the
                ' row count, and each field range is read at the same row offset k.
                If DtT.Rows(i - 1).Item("TABLETYPE") = 2 Then
                    Dim TID As String = DtT.Rows(i - 1).Item("TID").ToString
                    Dim TN As String = DtT.Rows(i - 1).Item("TABLENAME").ToString
                    Dim IsSta As Boolean = DtT.Rows(i - 1).Item("ISCONST")
                    ExcelView.GetLock()
                    ' The row count is read before TN may be replaced by the temp name, because
                    ' only the real table name exists as a workbook range.
                    Dim intRow As Integer = Range(TN).RowCount
                    ExcelView.ReleaseLock()
                    ' This is the same empty-copy step as for type 1 tables, and its name is again
                    ' recorded in TEMPNAME.
                    If TP Then
                        Dim tpName As String = "[" & TN & "_" & Guid.NewGuid().ToString & "]"
                        DtT.Rows(i - 1).Item("TEMPNAME") = tpName
                        Dim TRSql As New TransactionItem
                        TRSql.CommandText = "SELECT * INTO " & tpName & " FROM [" & TN & "] WHERE 1=2"
                        TRSql.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(TRSql)
                        TN = tpName
                    End If
                    ' This lock is held across every row and field read of the table and released
                    ' once all rows are queued.
                    ExcelView.GetLock()
                    Dim TRp As New TransactionItem
                    ' Existing rows with this ID are deleted first, so the inserted rows replace
                    ' them rather than add to them. With TP, the delete runs against the empty
                    ' copy.
                    TRp.CommandText = "DELETE FROM " & TN & " WHERE ID =@ID"
                    TRp.Parameters.AddWithValue("@ID", ID)
                    TRp.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(TRp)
                    If DtT.Rows(i - 1).Item("ISNOTSAVE") = False Or TP = True Then
                        ' Range row k is queued only if bInsert becomes True. SEQ is k itself, so
                        ' skipped rows leave gaps: with rows 1 and 3 filled, SEQ 1 and 3 are
                        ' written.
                        For k As Integer = 1 To intRow
                            Dim bInsert As Boolean = False
                            ' Each row gets its own item, so a parameter named @FIELDNAME can be
                            ' reused on the next row without clashing.
                            Dim TRS As New TransactionItem
                            TRS.Parameters.Clear()
                            sINSERT = " INSERT INTO " & TN & "("
                            sValue = ""
                            For j As Integer = 1 To DtF.Rows.Count
                                If DtF.Rows(j - 1).Item("TID") = TID And DtF.Rows(j - 1).Item("ISNOTDATA") = False Then
                                    Dim IB As Byte()
                                    Dim sval As String = ""
                                    Dim FN As String = DtF.Rows(j - 1).Item("FIELDNAME").ToString
                                    Dim FA As String = DtF.Rows(j - 1).Item("FIELDALIAS").ToString
                                    Dim DT As String = DtF.Rows(j - 1).Item("DATATYPE").ToString
                                    Dim bl As Boolean = DtF.Rows(j - 1).Item("ISBOOL")
                                    Dim bNone As Boolean = False
                                    ' A row counts as filled when some field's merge-area top-left
                                    ' value is non-empty and does not contain 图片区域. For ISCONST
                                    ' tables, cells with formulas do not count. For ISBOOL fields
                                    ' the value must convert to True, so a False alone adds no
                                    ' row.
                                    If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing = False Then
                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString <> "" And InStr(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString, "图片区域") = 0 Then
                                            If IsSta Then
                                                If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).HasFormula = False Then
                                                    If bl Then
                                                        ' CBool throws for text that cannot be read as a
                                                        ' Boolean, which ends the save in the Catch.
                                                        If CBool(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value) Then
                                                            bInsert = True
                                                        End If
                                                    Else
                                                        bInsert = True
                                                    End If
                                                End If
                                            Else
                                                If bl Then
                                                    If CBool(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value) Then
                                                        bInsert = True
                                                    End If
                                                Else
                                                    bInsert = True
                                                End If
                                            End If

                                        End If
                                    End If
                                    ' Unlike type 1, most values here are written into the SQL
                                    ' text. A date becomes a quoted literal in DateTime's default
                                    ' string form for the current culture, and an empty date
                                    ' becomes null.
                                    If DT = "日期型" Then
                                        Dim ds1 As DateTime
                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                            If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString <> "" Then
                                                If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).ValueType = ValueType.Number Then
                                                    ds1 = ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value)
                                                Else
                                                    ds1 = FormatDateTime(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value, vbGeneralDate)
                                                End If
                                                sValue = sValue & "'" & ds1 & "',"
                                            Else
                                                sValue = sValue & "null,"
                                            End If
                                        Else
                                            sValue = sValue & "null,"
                                        End If
                                    ElseIf DT = "图片型" Then
                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                            Dim ImgName As String = Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString
                                            Dim DrsImage = From DrImg In Ds.Tables("SYS_IMAGE").Rows
                                                           Where DrImg("FILEID") = ImgName
                                            If DrsImage.Count > 0 Then
                                                IB = DrsImage(0).Item("IMGDATA")
                                                TRS.Parameters.AddWithValue("@" & FN & k.ToString, IB)
                                            Else
                                                TRS.Parameters.AddWithValue("@" & FN & k.ToString, New Byte(0) {})
                                            End If
                                        Else
                                            TRS.Parameters.AddWithValue("@" & FN & k.ToString, New Byte(0) {})
                                        End If
                                        sValue = sValue & "@" & FN & k.ToString & ","
                                    ElseIf DT = "整数型" Or DT = "小数型" Then
                                        Dim dsNum As Double
                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                            If IsWF Then
                                                If GetTaskFieldList("Edit").IndexOf(FN) <> -1 Then
                                                    dsNum = 0
                                                Else
                                                    bNone = True
                                                End If
                                            Else
                                                dsNum = 0
                                            End If
                                        ElseIf Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString = "" Then
                                            If IsWF Then
                                                If GetTaskFieldList("Edit").IndexOf(FN) <> -1 Then
                                                    dsNum = 0
                                                Else
                                                    bNone = True
                                                End If
                                            Else
                                                dsNum = 0
                                            End If
                                        Else
                                            ' Implicit Double conversion throws for non-numeric
                                            ' text.
                                            dsNum = Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value
                                        End If
                                        If Not bNone Then
                                            sValue = sValue & dsNum.ToString & ","
                                        End If
                                    ElseIf DT = "附件型" Then
                                        ' The hyperlink count is checked on the cell itself, but
                                        ' the link is read from its merge area's top-left cell.
                                        ' With no link the value is an empty string and the column
                                        ' stays in the INSERT.
                                        If Range(FN).Cells(k - 1, 0).Hyperlinks.Count > 0 Then
                                            Dim myst As String = Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Hyperlinks(0).ScreenTip
                                            sval = (Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Hyperlinks(0).TextToDisplay) & "|" & myst
                                        Else
                                            sval = ""
                                        End If
                                        TRS.Parameters.AddWithValue("@" & FN, sval)
                                        sValue = sValue & "@" & FN & ","
                                    ElseIf DT = "附件图片型" Then
                                        ' This is the same "|" cut as for type 1. An empty cell is
                                        ' stored as an empty string rather than ''.
                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                            sval = ""
                                        Else
                                            Dim Svals As String = Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString
                                            Dim svNext As Integer = InStr(Svals, "|")
                                            If svNext = 0 Then
                                                svNext = Svals.Length
                                            Else
                                                svNext -= 1
                                            End If
                                            sval = Mid(Svals, 1, svNext)
                                        End If
                                        TRS.Parameters.AddWithValue("@" & FN, sval)
                                        sValue = sValue & "@" & FN & ","
                                    Else
                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                            sval = ""
                                        Else
                                            sval = Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString
                                        End If
                                        TRS.Parameters.AddWithValue("@" & FN, sval.ToString)
                                        sValue = sValue & "@" & FN & ","

                                    End If
                                    ' Only the numeric branch sets bNone, so every other field
                                    ' always keeps its column name.
                                    If Not bNone Then sINSERT = sINSERT & FN & ","
                                End If
                            Next
                            ' The tail binds the shared ID and writes the row number k as a
                            ' literal SEQ.
                            sINSERT = sINSERT & "ID,SEQ) VALUES(" & sValue & "@ID," & k.ToString & ")"
                            TRS.Parameters.AddWithValue("@ID", ID)
                            ' sINSERT always holds text here, so only bInsert decides whether the
                            ' row is queued.
                            If bInsert = True And sINSERT <> "" Then
                                TRS.CommandText = sINSERT
                                TRS.CommandType = DbCommandType.Text
                                CmdB.Transaction.Add(TRS)
                            End If
                        Next
                    End If
                    ' This release happens even when ISNOTSAVE skipped the row loop, matching the
                    ' lock taken before the DELETE.
                    ExcelView.ReleaseLock()
                End If
                ' A type 4 table is a grid. Each cell of the FY range maps to one row, with F_X as
                ' its zero-based column and F_Y as its zero-based row. FIELDXY 1 fields supply row
                ' headers from column 0 at row k, and FIELDXY 2 fields supply column headers from
                ' row 0 at column b.
                If DtT.Rows(i - 1).Item("TABLETYPE") = 4 Then
                    Dim FY As String = ""
                    ' SEQ counts only queued cells in row-major order. In a 2×2 grid whose last
                    ' cell is empty and not required, the cells (F_X,F_Y) (0,0), (1,0) and (0,1)
                    ' get SEQ 1, 2 and 3.
                    Dim SEQ As Integer = 0
                    Dim TID As String = DtT.Rows(i - 1).Item("TID").ToString
                    Dim TN As String = DtT.Rows(i - 1).Item("TABLENAME").ToString
                    Dim IsSta As Boolean = DtT.Rows(i - 1).Item("ISCONST")

                    ' FY is the FIELDNAME of the first row with FIELDXY 3, searched over this
                    ' table's rows of SYS_TABLEFIELD. Its workbook range fixes the grid size.
                    Dim DrFy = From row In DtF.Rows
                               Where row("TID") = TID And row("FIELDXY") = 3
                    ' bReqY stays False when the table has no FIELDXY 3 field, and empty grid
                    ' cells are then never reported as missing.
                    Dim bReqY As Boolean = False
                    If DrFy.Count > 0 Then
                        FY = DrFy(0).Item("FIELDNAME")
                        bReqY = DrFy(0).Item("ISREQUIRED")
                    End If
                    ExcelView.GetLock()
                    Dim irow As Integer
                    Dim lcol As Integer
                    ' If no defined name matches FY, both sizes are 0 and the loops below queue
                    ' nothing for this table.
                    If ExcelView.ActiveWorkbook.Names(FY) IsNot Nothing Then
                        irow = Range(FY).RowCount
                        lcol = Range(FY).ColumnCount
                    Else
                        irow = 0
                        lcol = 0
                    End If
                    ExcelView.ReleaseLock()
                    ExcelView.GetLock()
                    ' The lock taken just above covers the whole grid. Each validation return
                    ' releases it through the HasLock check before leaving.
                    If DtT.Rows(i - 1).Item("ISNOTSAVE") = False Or TP = True Then
                        For k As Integer = 1 To irow
                            For b As Integer = 1 To lcol
                                Dim bInsert As Boolean = False
                                Dim TRS As New TransactionItem
                                TRS.Parameters.Clear()
                                sINSERT = " INSERT INTO " & TN & "("
                                sValue = ""
                                ' The first row and first column are always queued so that header
                                ' values are stored even when their data cell is empty. Other
                                ' cells are queued only when the FY cell has a value.
                                If Range(FY).Cells(k - 1, b - 1).Value IsNot Nothing Or b = 1 Or k = 1 Then
                                    bInsert = True
                                    sINSERT &= "F_X,F_Y,"
                                    ' Arithmetic binds tighter than &, so for b=3 and k=2 this
                                    ' yields "2,1,", meaning F_X=2 and F_Y=1.
                                    sValue = b - 1 & "," & k - 1 & ","
                                    For j As Integer = 1 To DtF.Rows.Count
                                        If DtF.Rows(j - 1).Item("TID") = TID And DtF.Rows(j - 1).Item("ISNOTDATA") = False Then
                                            ' bReq is used only by the FIELDXY 1 and 2 branches.
                                            ' Empty FIELDXY 3 values are covered by the bReqY
                                            ' check on skipped cells.
                                            bReq = DtF.Rows(j - 1).Item("ISREQUIRED")
                                            Dim FN As String = DtF.Rows(j - 1).Item("FIELDNAME").ToString
                                            Dim DT As String = DtF.Rows(j - 1).Item("DATATYPE").ToString
                                            If DtF.Rows(j - 1).Item("FIELDXY") = 1 Then
                                                sINSERT &= FN & ","
                                                ' A required row header with an empty cell stops the
                                                ' whole save. ID is cleared, C_Add038 is shown, the
                                                ' cell is selected, the lock is released, and False
                                                ' is returned before anything has been executed.
                                                If bReq And Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                                    ID = ""
                                                    LoadPB.IsIndeterminate = False
                                                    Dim sMSG As String = Application.Current.Resources("C_Add038")
                                                    C1.WPF.C1MessageBox.Show(sMSG, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                                    Range(FN).Cells(k - 1, 0).Select()
                                                    If ExcelView.ActiveWorkbookSet.HasLock Then
                                                        ExcelView.ReleaseLock()
                                                    End If
                                                    Return False
                                                Else
                                                    If DT = "日期型" Then
                                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                                            If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString <> "" Then
                                                                If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).ValueType = ValueType.Number Then
                                                                    ' A serial number is formatted as "yyyy-MM-dd
                                                                    ' HH:mm:ss". Text must pass IsDate, otherwise
                                                                    ' C_Add039 is shown with the bad value in brackets
                                                                    ' and the save stops.
                                                                    sValue = sValue & "'" & Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss") & "',"
                                                                Else
                                                                    If IsDate(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value) Then
                                                                        sValue = sValue & "'" & FormatDateTime(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value, vbGeneralDate).ToString & "',"
                                                                    Else
                                                                        ID = ""
                                                                        LoadPB.IsIndeterminate = False
                                                                        Dim loginfo As String = "[" & Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString & "]" & Application.Current.Resources("C_Add039")
                                                                        C1.WPF.C1MessageBox.Show(loginfo, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                                                        Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Select()
                                                                        If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                            ExcelView.ReleaseLock()
                                                                        End If
                                                                        Return False
                                                                    End If
                                                                End If
                                                            Else
                                                                sValue = sValue & "null,"
                                                            End If
                                                        Else
                                                            sValue = sValue & "null,"
                                                        End If
                                                    ElseIf DT = "整数型" Or DT = "小数型" Then
                                                        ' An empty number becomes a literal 0 and numeric
                                                        ' text is bound as a Double. Anything else stops the
                                                        ' save with C_Add040.
                                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value Is Nothing Then
                                                            sValue = sValue & "0,"
                                                        ElseIf Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString = "" Then
                                                            sValue = sValue & "0,"
                                                        ElseIf IsNumeric(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value) Then
                                                            TRS.Parameters.AddWithValue("@" & FN, CDbl(Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value))
                                                            sValue = sValue & "@" & FN & ","
                                                        Else
                                                            ID = ""
                                                            LoadPB.IsIndeterminate = False
                                                            Dim loginfo As String = "[" & Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString + "]" & Application.Current.Resources("C_Add040")
                                                            C1.WPF.C1MessageBox.Show(loginfo, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                                            Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Select()
                                                            If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                ExcelView.ReleaseLock()
                                                            End If
                                                            Return False
                                                        End If
                                                    Else
                                                        ' Other types bind the cell text, or write '' when
                                                        ' the cell is empty.
                                                        If Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                                            TRS.Parameters.AddWithValue("@" & FN, Range(FN).Cells(k - 1, 0).MergeArea.Cells(0, 0).Value.ToString)
                                                            sValue = sValue & "@" & FN & ","
                                                        Else
                                                            sValue = sValue & "'',"
                                                        End If
                                                    End If
                                                End If
                                            ElseIf DtF.Rows(j - 1).Item("FIELDXY") = 2 Then
                                                ' Column headers mirror the row-header handling but
                                                ' read row 0 at column b, so every cell in a grid
                                                ' column shares the same header value.
                                                sINSERT &= FN & ","
                                                If bReq And Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value Is Nothing Then
                                                    ID = ""
                                                    LoadPB.IsIndeterminate = False
                                                    Dim sMSG As String = Application.Current.Resources("C_Add038")
                                                    C1.WPF.C1MessageBox.Show(sMSG, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                                    Range(FN).Cells(0, b - 1).Select()
                                                    If ExcelView.ActiveWorkbookSet.HasLock Then
                                                        ExcelView.ReleaseLock()
                                                    End If
                                                    Return False
                                                Else
                                                    If DT = "日期型" Then
                                                        If Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                                            If Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value.ToString <> "" Then
                                                                If Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).ValueType = ValueType.Number Then
                                                                    sValue = sValue & "'" & Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss") & "',"
                                                                Else
                                                                    If IsDate(Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value) Then
                                                                        sValue = sValue & "'" & FormatDateTime(Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value, vbGeneralDate).ToString & "',"
                                                                    Else
                                                                        ID = ""
                                                                        LoadPB.IsIndeterminate = False
                                                                        Dim loginfo As String = "[" & Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value.ToString & "]" & Application.Current.Resources("C_Add039")
                                                                        C1.WPF.C1MessageBox.Show(loginfo, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                                                        Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Select()
                                                                        If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                            ExcelView.ReleaseLock()
                                                                        End If
                                                                        Return False
                                                                    End If
                                                                End If
                                                            Else
                                                                sValue = sValue & "null,"
                                                            End If
                                                        Else
                                                            sValue = sValue & "null,"
                                                        End If
                                                    ElseIf DT = "整数型" Or DT = "小数型" Then
                                                        If Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value Is Nothing Then
                                                            sValue = sValue & "0,"
                                                        ElseIf Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value.ToString = "" Then
                                                            sValue = sValue & "0,"
                                                        ElseIf IsNumeric(Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value) Then
                                                            TRS.Parameters.AddWithValue("@" & FN, CDbl(Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value))
                                                            sValue = sValue & "@" & FN & ","
                                                        Else
                                                            ID = ""
                                                            LoadPB.IsIndeterminate = False
                                                            Dim loginfo As String = "[" & Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value.ToString + "]" & Application.Current.Resources("C_Add040")
                                                            C1.WPF.C1MessageBox.Show(loginfo, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                                            Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Select()
                                                            If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                ExcelView.ReleaseLock()
                                                            End If
                                                            Return False
                                                        End If
                                                    Else
                                                        If Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value IsNot Nothing Then
                                                            TRS.Parameters.AddWithValue("@" & FN, Range(FN).Cells(0, b - 1).MergeArea.Cells(0, 0).Value.ToString)
                                                            sValue = sValue & "@" & FN & ","
                                                        Else
                                                            sValue = sValue & "'',"
                                                        End If
                                                    End If
                                                End If
                                            ElseIf DtF.Rows(j - 1).Item("FIELDXY") = 3 Then
                                                ' A data field is read at (k,b) directly rather than
                                                ' through a merge area. The same date and number
                                                ' rules apply, but there is no required check here.
                                                sINSERT &= FN & ","
                                                If DT = "日期型" Then
                                                    If Range(FN).Cells(k - 1, b - 1).Value IsNot Nothing Then
                                                        If Range(FN).Cells(k - 1, b - 1).Value.ToString <> "" Then
                                                            If Range(FN).Cells(k - 1, b - 1).ValueType = ValueType.Number Then
                                                                sValue = sValue & "'" & Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(FN).Cells(k - 1, b - 1).Value), "yyyy-MM-dd HH:mm:ss") & "',"
                                                            Else
                                                                If IsDate(Range(FN).Cells(k - 1, b - 1).Value) Then
                                                                    sValue = sValue & "'" & FormatDateTime(Range(FN).Cells(k - 1, b - 1).Value, vbGeneralDate).ToString & "',"
                                                                Else
                                                                    ID = ""
                                                                    LoadPB.IsIndeterminate = False
                                                                    Dim loginfo As String = "[" & Range(FN).Cells(k - 1, b - 1).Value.ToString & "]" & Application.Current.Resources("C_Add039")
                                                                    C1.WPF.C1MessageBox.Show(loginfo, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                                                    Range(FN).Cells(k - 1, b - 1).Select()
                                                                    If ExcelView.ActiveWorkbookSet.HasLock Then
                                                                        ExcelView.ReleaseLock()
                                                                    End If
                                                                    Return False
                                                                End If
                                                            End If
                                                        Else
                                                            sValue = sValue & "null,"
                                                        End If
                                                    Else
                                                        sValue = sValue & "null,"
                                                    End If
                                                ElseIf DT = "整数型" Or DT = "小数型" Then
                                                    If Range(FN).Cells(k - 1, b - 1).Value Is Nothing Then
                                                        sValue = sValue & "0,"
                                                    ElseIf Range(FN).Cells(k - 1, b - 1).Value.ToString = "" Then
                                                        sValue = sValue & "0,"
                                                    ElseIf IsNumeric(Range(FN).Cells(k - 1, b - 1).Value) Then
                                                        TRS.Parameters.AddWithValue("@" & FN, CDbl(Range(FN).Cells(k - 1, b - 1).Value))
                                                        sValue = sValue & "@" & FN & ","
                                                    Else
                                                        ID = ""
                                                        LoadPB.IsIndeterminate = False
                                                        Dim loginfo As String = "[" & Range(FN).Cells(k - 1, b - 1).Value.ToString + "]" & Application.Current.Resources("C_Add040")
                                                        C1.WPF.C1MessageBox.Show(loginfo, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                                        Range(FN).Cells(k - 1, b - 1).Select()
                                                        If ExcelView.ActiveWorkbookSet.HasLock Then
                                                            ExcelView.ReleaseLock()
                                                        End If
                                                        Return False
                                                    End If
                                                Else
                                                    ' Other data types bind the cell text, or write ''
                                                    ' when the cell is empty.
                                                    If Range(FN).Cells(k - 1, b - 1).Value IsNot Nothing Then
                                                        TRS.Parameters.AddWithValue("@" & FN, Range(FN).Cells(k - 1, b - 1).Value.ToString)
                                                        sValue = sValue & "@" & FN & ","
                                                    Else
                                                        sValue = sValue & "'',"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                Else
                                    ' Reached only for empty data cells outside the first row and
                                    ' column. bReqY holds the ISREQUIRED flag of the FY data
                                    ' field, or False if there is none. Whether this stops the
                                    ' save therefore depends on that flag and on the merged
                                    ' block's top-left value.
                                    If bReqY And Range(FY).Cells(k - 1, b - 1).MergeArea.Cells(0, 0).Value Is Nothing Then
                                        ID = ""
                                        LoadPB.IsIndeterminate = False
                                        Dim sMSG As String = Application.Current.Resources("C_Add038")
                                        C1.WPF.C1MessageBox.Show(sMSG, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                        Range(FY).Cells(k - 1, b - 1).Select()
                                        If ExcelView.ActiveWorkbookSet.HasLock Then
                                            ExcelView.ReleaseLock()
                                        End If
                                        Return False
                                    Else
                                        ' An empty data cell that is not required is skipped and
                                        ' does not advance SEQ.
                                        bInsert = False
                                    End If
                                End If

                                If bInsert = True Then
                                    SEQ += 1
                                    ' The column list already starts with F_X,F_Y, so the tail
                                    ' adds only ID and the running SEQ.
                                    sINSERT = sINSERT & "ID,SEQ) VALUES(" & sValue & "@ID," & SEQ.ToString & ")"
                                    TRS.Parameters.AddWithValue("@ID", ID)
                                    TRS.CommandText = sINSERT
                                    TRS.CommandType = DbCommandType.Text
                                    CmdB.Transaction.Add(TRS)
                                End If
                            Next
                        Next
                    End If
                    ' This release matches the lock taken before the grid loops, even when
                    ' ISNOTSAVE skipped them.
                    ExcelView.ReleaseLock()
                End If
            Next
            ' With TP, the ID chosen for the temp rows is dropped and the entry value restored, so
            ' only the copies carry the new ID.
            If TP Then ID = DataID
            ' All queued items run together, and an empty UP.ErrMsg is taken as success.
            Dim UP As DbCommandExecuteResult = CmdB.Execute()
            If UP.ErrMsg = "" Then
                LoadPB.IsIndeterminate = False
                If Msg Then C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add042"), MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                ' The timer is created only once per view. After that, each later save leaves it
                ' running, and LockTimeTick is called every 60 seconds.
                If LockTimer Is Nothing Then
                    LockTimer = New DispatcherTimer
                    ' The TimeSpan arguments are days, hours, minutes, seconds and milliseconds,
                    ' so this is 60 seconds.
                    LockTimer.Interval = New TimeSpan(0, 0, 0, 60, 0)
                    AddHandler LockTimer.Tick, AddressOf LockTimeTick
                    LockTimer.Start()
                End If
            Else
                ' The workbook lock may already be free at this point, so HasLock is checked
                ' before releasing it.
                If ExcelView.ActiveWorkbookSet.HasLock Then
                    ExcelView.ReleaseLock()
                End If
                ' SQLite reports key violations as "UNIQUE constraint failed: table.column". The
                ' message is therefore searched for each table name that has KEYTIPS, and the
                ' first match replaces the message with that table's tip.
                If InStr(UP.ErrMsg, "UNIQUE constraint failed") > 0 Then
                    Dim DrsT = From Row In DtT.Rows
                               Where Row.Item("KEYTIPS") <> ""
                    For b As Integer = 1 To DrsT.Count
                        If InStr(UP.ErrMsg, DrsT(b - 1)("TABLENAME").ToString) > 0 Then
                            UP.ErrMsg = DrsT(b - 1)("KEYTIPS")
                            Exit For
                        End If
                    Next
                    ' If no tip matched, the raw text still contains the constraint wording and is
                    ' replaced by the generic C_Add043. A tip that itself contains those words
                    ' would be replaced as well.
                    If InStr(UP.ErrMsg, "PRIMARY KEY") > 0 OrElse InStr(UP.ErrMsg, "UNIQUE constraint failed") > 0 Then
                        UP.ErrMsg = Application.Current.Resources("C_Add043")
                    End If
                End If
                ' The codes in the title tell the failed-execute path (E2028) apart from the
                ' exception path (E2029).
                C1.WPF.C1MessageBox.Show(UP.ErrMsg, MsgT3 & "E2028", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                ' ID is cleared so the view holds no reference to a record that was never written.
                ID = ""
                LoadPB.IsIndeterminate = False
                Return False
            End If
        Catch ex As Exception
            ' Any conversion error or other exception raised while building or executing ends
            ' here, with the lock released and a message shown.
            If ExcelView.ActiveWorkbookSet.HasLock Then
                ExcelView.ReleaseLock()
            End If
            LoadPB.IsIndeterminate = False
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E2029", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Return False
        End Try
        ' True is reached only after Execute reported no error.
        Return True
    End Function
End Class
