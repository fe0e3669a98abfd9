' Keeps a report's spreadsheet in step with its table definitions. It registers merge-area names,
' writes transferred field values into cells, realigns or removes pictures and orphaned image
' records, shifts or copies form controls down a table's rows, and issues auto-numbered ids from
' SYS_AUTOID. Configuration is read from the DataTables in Ds. Edits are wrapped in
' ExcelView.GetLock/ReleaseLock, and most catch blocks release the lock if it is still held.
' FindOcx and CopyOcx rebind the shared Range member to a table's worksheet before resolving
' names, and CopyOcx marks its copies with subscript text so a later run can find and delete them.
Imports C1.WPF
Imports SpreadsheetGear
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Windows
Imports SpreadsheetGear.Windows.Controls

Partial Public Class ReportView
    Inherits Global.System.Windows.Controls.UserControl


    ''' <summary>
    ''' For each SYS_TABLE row with TABLETYPE 2 or 4 and a MERGEAREA value, the part before the
    ''' first "|" is a comma list of addresses. Each address becomes a workbook name TABLENAME_MA_n
    ''' on TABLESHEET and is recorded in MaList. The part after the "|" is a comma list of
    ''' expressions whose [alias] tokens are rewritten and added to MbList. Example:
    ''' "A1:B2,,C3|[Qty]" on table T gives T_MA_1 and T_MA_3, because the empty entry still uses up
    ''' index 2.
    ''' </summary>
    Private Sub MergeAlias()
        Try
            Dim Dt As DataTable = Ds.Tables("SYS_TABLE")
            Dim A() As String
            Dim C() As String
            Dim Nm As String
            Dim TID As String

            MaList.Clear()

            For jj = 1 To Dt.Rows.Count
                If Dt.Rows(jj - 1)("TABLETYPE") = 2 Or Dt.Rows(jj - 1)("TABLETYPE") = 4 Then
                    If Dt.Rows(jj - 1)("MERGEAREA") IsNot Nothing Then
                        TID = Dt.Rows(jj - 1)("TID")
                        A = Split(Dt.Rows(jj - 1)("MERGEAREA"), "|")
                        C = Split(A(0), ",")
                        With ExcelView
                            ' The lock is held only while names are added; the MbList pass below
                            ' does not touch the workbook.
                            .GetLock()
                            For ii2 = 1 To C.Length
                                If C(ii2 - 1) <> "" Then
                                    Nm = Dt.Rows(jj - 1)("TABLENAME") + "_MA_" + ii2.ToString
                                    ' The name's formula is "=" followed by sheet name, "!" and
                                    ' the address taken from MERGEAREA.
                                    ExcelView.ActiveWorkbook.Names.Add(Nm, "=" + Dt.Rows(jj - 1)("TABLESHEET") + "!" + C(ii2 - 1))
                                    MaList.Add(Nm, Nm)
                                End If
                            Next
                            .ReleaseLock()
                        End With

                        If A.Length >= 2 Then
                            C = Split(A(1), ",")
                            For ii2 = 1 To C.Length
                                If C(ii2 - 1) <> "" Then
                                    Dim B As String = ReplaceFieldName(TID, C(ii2 - 1))
                                    MbList.Add(B, B)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Catch Ex As Exception
            C1.WPF.C1MessageBox.Show(Ex.Message, MsgT3 + "E2017")
            If ExcelView.ActiveWorkbookSet.HasLock Then
                ExcelView.ReleaseLock()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Every SYS_TABLEFIELD row whose TID matches contributes one replacement of "[FIELDALIAS]"
    ''' with FIELDNAME, applied in row order. Example: alias Qty with name QTY_1 turns "[Qty]*2"
    ''' into "QTY_1*2". Text without matching tokens comes back unchanged.
    ''' </summary>
    Private Function ReplaceFieldName(ByVal TID As String, ByVal Text As String) As String
        Dim Dt As DataTable = Ds.Tables("SYS_TABLEFIELD")
        Dim ii As Integer
        Dim A = From Dr As DataRow In Dt.Rows Where Dr("TID") = TID
        For ii = 1 To A.Count
            Text = Replace(Text, "[" + A(ii - 1)("FIELDALIAS") + "]", A(ii - 1)("FIELDNAME"))
        Next
        Return Text
    End Function

    ''' <summary>
    ''' TFV is expected as comma-separated "table.field=value" pairs. Brackets and single quotes are
    ''' stripped first, so "[T].[Qty]='5'" becomes "T.Qty=5", and the string "5" is written into the
    ''' top-left cell of the range named Qty. A pair without exactly one "=" and one "." is skipped,
    ''' and a value containing a comma is split into separate pieces.
    ''' </summary>
    Private Sub Transfer()
        Try
            TFV = Replace(TFV, "[", "")
            TFV = Replace(TFV, "]", "")
            TFV = Replace(TFV, "'", "")
            Dim A() As String = Split(TFV, ",")
            Dim B() As String

            ' Detaching the handler stops these writes from firing ExcelView_RangeChanged; the
            ' Finally block reattaches it even after an error.
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            For ii = 1 To A.Length
                B = Split(A(ii - 1), "=")
                If B.Length = 2 Then
                    Dim C() As String = Split(B(0), ".")
                    If C.Length = 2 Then
                        With ExcelView
                            .GetLock()
                            Range(C(1).ToString).Cells(0, 0).Value = B(1).ToString
                            .ReleaseLock()
                        End With
                    End If
                End If
            Next
        Catch Ex As Exception
            ' Error code E2016; the lock is released only if it is still held after the failure.
            C1.WPF.C1MessageBox.Show(Ex.Message, MsgT3 + "E2016")
            If ExcelView.ActiveWorkbookSet.HasLock Then
                ExcelView.ReleaseLock()
            End If
        Finally
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        End Try

    End Sub

    ''' <summary>
    ''' For every field of table TNA, each cell in the field's named range holds a picture name
    ''' unless it is empty or starts with the fixed five-character prefix. Each such picture on the
    ''' active sheet is moved to its cell's row, and every name is collected in AF. A second pass
    ''' deletes pictures not named in AF that sit on the table. Any exception silently ends the
    ''' method, keeping whatever moves or deletions were already made.
    ''' </summary>
    Private Sub ResetPic(ByVal TNA As String)
        Dim Dt As DataTable = Ds.Tables("SYS_TABLEFIELD")

        Dim ii As Integer
        Dim AF As New Collection
        Dim S As String
        Dim FN As String
        Dim R As Double

        Try
            Dim C = From Dr As DataRow In Dt.Rows Where Dr("TNA") = TNA

            For jj As Integer = 1 To C.Count
                FN = C(jj - 1)("FIELDNAME")
                For ii = 1 To Range(FN).RowCount
                    If Range(FN).Cells(ii - 1, 0).Value Is Nothing OrElse Left(Range(FN).Cells(ii - 1, 0).Value.ToString, 5) = "图片区域," Then
                        Continue For
                    End If
                    S = Range(FN).Cells(ii - 1, 0).Value
                    Dim Row As Integer = Range(FN).Cells(ii - 1, 0).Row
                    If Not AF.Contains(S) Then
                        AF.Add(S, S)
                    End If
                    ' RowToPoints gives the top of the row in points, and the picture sits 1.5
                    ' points lower. Example: a row top at 30 gives Top 31.5.
                    R = ExcelView.ActiveWorksheet.WindowInfo.RowToPoints(Row) + 1.5
                    If ExcelView.ActiveWorksheet.Shapes(S) IsNot Nothing Then
                        ExcelView.ActiveWorksheet.Shapes(S).Top = R
                    End If

                Next
            Next

            With ExcelView.ActiveWorksheet
                Dim D As Integer = .Shapes.Count
                ' Shapes are visited from the last index down, so a deletion does not shift the
                ' indexes still to be visited.
                For ii = 1 To D
                    If Not AF.Contains(.Shapes(D - ii).Name) AndAlso .Shapes(D - ii).Type = ShapeType.Picture Then
                        ' E is the negative row count of the current selection, so Offset(E, 0)
                        ' looks that many rows above the picture's top-left cell.
                        Dim E As Integer = -ExcelView.RangeSelection.RowCount
                        Dim F As IRange
                        F = Range(TNA).Intersect(.Shapes(D - ii).TopLeftCell)
                        If F IsNot Nothing Then
                            .Shapes(D - ii).Delete()
                        Else
                            ' A picture whose own cell lies outside the table is deleted only when
                            ' the cell E rows above it is inside the table and its name has at
                            ' least 36 characters. Example: with a 3-row selection, a picture at
                            ' row 10 is tested against row 7.
                            F = Range(TNA).Intersect(.Shapes(D - ii).TopLeftCell.Offset(E, 0))
                            If F IsNot Nothing And Len(.Shapes(D - ii).Name) >= 36 Then
                                .Shapes(D - ii).Delete()
                            End If
                        End If

                    End If
                Next
            End With
            C = Nothing
        Catch ex As Exception

        End Try
        AF = Nothing
    End Sub

    ''' <summary>
    ''' Walks SYS_IMAGE from its last row to its first. A FILEID that no worksheet has as a shape
    ''' name has its matching cells in the FIELDNAME range cleared across their whole merge area,
    ''' and its row is removed. Walking backwards keeps RemoveAt from shifting rows not yet visited.
    ''' </summary>
    Private Sub VerifyPIC()
        Dim ii As Integer, jj As Integer, kk As Integer
        Dim S As String
        Dim F As Boolean
        ExcelView.GetLock()
        Dim E As Integer = Ds.Tables("SYS_IMAGE").Rows.Count
        Dim A As String
        Try
            For ii = 1 To E
                F = False
                S = Ds.Tables("SYS_IMAGE").Rows(E - ii)("FILEID").ToString
                For jj = 1 To ExcelView.ActiveWorkbook.Worksheets.Count
                    If ExcelView.ActiveWorkbook.Worksheets(jj - 1).Shapes(S) IsNot Nothing Then
                        F = True
                        Exit For
                    End If
                Next
                If Not F Then
                    A = Ds.Tables("SYS_IMAGE").Rows(E - ii)("FIELDNAME").ToString
                    For kk = 1 To Range(A).RowCount
                        If Range(A).Cells(kk - 1, 0).Value IsNot Nothing AndAlso Range(A).Cells(kk - 1, 0).Value.ToString = S Then
                            Range(A).Cells(kk - 1, 0).MergeArea.ClearContents()
                        End If
                    Next
                    Ds.Tables("SYS_IMAGE").Rows.RemoveAt(E - ii)
                End If
            Next
        Catch ex As Exception

        End Try
        ' ReleaseLock sits after the Try so it runs even when the empty Catch has swallowed an
        ' error.
        ExcelView.ReleaseLock()
    End Sub

    ''' <summary>
    ''' The area Arn is the table range plus the four columns immediately to its right, over the
    ''' same rows. Example: for a table at B2:D10, column indexes are 1 and 3, so Col1 is 4 (E),
    ''' Col2 is 7 (H), and Arn is B2:D10 together with E2:H10. Only shapes anchored in the table's
    ''' first row inside Arn are considered.
    ''' </summary>
    Private Sub FindOcx(ByVal TN As String)
        ' Range is rebound to the table's worksheet, so the Range(...) lookups below resolve
        ' against that sheet.
        Range = Range(TN).Worksheet.Range
        Dim Row As Integer = Range(TN).Row
        Dim RowC As Integer = Range(TN).RowCount
        Dim Col As Integer = Range(TN).Column
        Dim ColC As Integer = Range(TN).ColumnCount
        Dim Col1 As Integer = Col + ColC
        Dim Col2 As Integer = Col1 + 3
        Dim Add1 As String = Cells(Row, Col1).Address
        Dim Add2 As String = Cells(Row + RowC - 1, Col2).Address
        Dim Arn As IRange = Range(TN).Union(Range(Add1 + ":" + Add2))

        Dim Shs As IShapes
        Dim Str As String = ""

        Shs = Range(TN).Worksheet.Shapes
        For jj = 1 To Shs.Count

            If Not Shs(jj - 1).Type = ShapeType.Picture And Not (Shs(jj - 1).FormControlType = 3) Then
                If Shs(jj - 1).TopLeftCell.Intersect(Arn) IsNot Nothing And Shs(jj - 1).TopLeftCell.Row = Row Then
                    ' Only form controls of type 2 carry a linked cell here. It is moved down by
                    ' the selection's row count, so a link at A5 with a 2-row selection becomes
                    ' A7.
                    If Shs(jj - 1).FormControlType = 2 Then
                        Str = Shs(jj - 1).ControlFormat.LinkedCell
                        ' Empty links and "#REF!" are left alone, since neither can be offset.
                        If Not Str = "" And Not Str = "#REF!" Then
                            Shs(jj - 1).ControlFormat.LinkedCell = Range(Str).Offset(ExcelView.RangeSelection.RowCount, 0).Address
                        End If
                    End If

                End If
            End If
        Next
    End Sub

    Private Sub CopyOcx()
        Dim Dt As DataTable = Ds.Tables("SYS_TABLE")
        Dim N As String

        Try
            With ExcelView
                .GetLock()
                For Each B As IWorksheet In ExcelView.ActiveWorkbook.Worksheets
                    Dim Cnt As Integer = B.Shapes.Count
                    For jj = 1 To Cnt
                        ' Deletion runs from the highest index down, so removing a shape does not
                        ' skip the next one.
                        If B.Shapes(Cnt - jj).TextFrame.Characters.Font.Subscript Then
                            B.Shapes(Cnt - jj).Delete()
                        End If
                    Next
                Next
                For jj = 1 To Dt.Rows.Count
                    If Dt.Rows(jj - 1)("TABLETYPE") = 2 Then
                        N = Dt.Rows(jj - 1)("TABLENAME")
                        Range = Range(N).Worksheet.Range
                        Dim Row As Integer = Range(N).Row
                        Dim RowC As Integer = Range(N).RowCount
                        Dim Col As Integer = Range(N).Column
                        Dim ColC As Integer = Range(N).ColumnCount
                        Dim Col1 As Integer = Col + ColC
                        Dim Col2 As Integer = Col1 + 3
                        Dim Add1 As String = Cells(Row, Col1).Address
                        Dim Add2 As String = Cells(Row + RowC - 1, Col2).Address
                        Dim Arn As IRange = Range(N).Union(Range(Add1 + ":" + Add2))
                        Dim Shs As IShapes

                        Dim Str2 As String
                        Dim Shp As IShape
                        Dim Str As String
                        Dim Tp As FormControlType
                        Dim Left As Double, Top As Double, Wid As Double, Hei As Double
                        Dim Row1 As Integer

                        Shs = Range(N).Worksheet.Shapes
                        ' VB fixes the loop bound when the loop starts, so shapes added inside it
                        ' do not extend the loop.
                        For kk = 1 To Shs.Count
                            If Shs(kk - 1).FormControlType = 1 Or Shs(kk - 1).FormControlType = 2 Or Shs(kk - 1).FormControlType = 6 Then
                                Str = ""
                                If Shs(kk - 1).TopLeftCell.Intersect(Arn) IsNot Nothing And Shs(kk - 1).TopLeftCell.Row = Row Then
                                    Str2 = Shs(kk - 1).Name
                                    Tp = Shs(kk - 1).FormControlType
                                    If Tp = 2 Then
                                        Str = Shs(kk - 1).ControlFormat.LinkedCell
                                    End If

                                    Row1 = Shs(kk - 1).TopLeftCell.Row

                                    For l2 = 1 To Range(N).RowCount - 1
                                        Left = Shs(kk - 1).Left
                                        ' The copy keeps the original's vertical offset within its
                                        ' row. Example: an original Top of 103 in a row starting
                                        ' at 100, copied to a row starting at 120, gives Top 123.
                                        Top = Range(N).Worksheet.WindowInfo.RowToPoints(Row1 + l2) + (Shs(kk - 1).Top - Range(N).Worksheet.WindowInfo.RowToPoints(Shs(kk - 1).TopLeftCell.Row))
                                        Wid = Shs(kk - 1).Width
                                        Hei = Shs(kk - 1).Height
                                        Shp = Range.Worksheet.Shapes.AddFormControl(Tp, Left, Top, Wid, Hei)
                                        If Str <> "" Then
                                            ' A type-2 copy starts checked (1) when its linked
                                            ' cell, l2 rows below the original's link, holds text
                                            ' equal to "True", and unchecked (0) otherwise.
                                            If Not Range(Str).Offset(l2, 0).Value Is Nothing Then
                                                If Range(Str).Offset(l2, 0).Value.ToString = "True" Then
                                                    Shp.ControlFormat.Value = 1
                                                Else
                                                    Shp.ControlFormat.Value = 0
                                                End If
                                            End If
                                            Shp.ControlFormat.LinkedCell = Range(Str).Offset(l2, 0).Address
                                            Shp.Line.Visible = Shs(kk - 1).Line.Visible
                                            Shp.Fill.ForeColor.RGB = Shs(kk - 1).Fill.ForeColor.RGB
                                            Shp.Fill.Solid()
                                        End If
                                        Shp.TextFrame.Characters.Font.Size = Shs(kk - 1).TextFrame.Characters.Font.Size
                                        Shp.TextFrame.Characters.Font.Bold = Shs(kk - 1).TextFrame.Characters.Font.Bold
                                        Shp.TextFrame.Characters.Font.Name = Shs(kk - 1).TextFrame.Characters.Font.Name
                                        Shp.TextFrame.Characters.Text = Shs(kk - 1).TextFrame.Characters.Text

                                        Shp.TextFrame.Characters.Font.Subscript = True

                                        Shp.PrintObject = Shs(kk - 1).PrintObject
                                        Shp.Locked = Shs(kk - 1).Locked
                                        ' Every copy takes the original's name, so several shapes
                                        ' end up sharing one name.
                                        Shp.Name = Str2
                                    Next

                                End If
                            End If
                        Next
                    End If
                Next
                .ReleaseLock()
            End With

        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then
                ExcelView.ReleaseLock()
            End If
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 + "E2078")
        End Try
    End Sub

    Public Sub LoadDll(ByVal FileName As String)

    End Sub


    ''' <summary>
    ''' Returns a comma-terminated list of RS ids for auto-id definition N, also appending each id
    ''' to AgainList and its AID to AIDList. With ISAGAIN set, ids from GetAgainID are reused first,
    ''' using mode 0 to 3 by the granularity of IDDATE. New ids are IDSET, then today formatted with
    ''' IDDATE, then IDMAX padded via GetZero(IDLEN). SetAutoID then stores the next counter value.
    ''' </summary>
    Private Function GetAutoID(ByVal N As String, ByVal RS As Integer) As String
        Dim Dt As DataTable
        Dim BL As String = ""
        Dim DG As String = ""
        Dim RQ As Date = CDate(CurrentDate)
        Dim AID As String, IDSET As String, IDDATE As String
        Dim IDMAX As Integer, IDLEN As Integer
        Dim ISAGAIN As Boolean
        ' A starts with one element, so A.Length - 1 is 0 when no ids are reused.
        Dim A() As String = {0}
        Dim ENDDATE As Date

        Try
            ClearCmdB()
            ' Single quotes in N are doubled so the name stays a single SQL literal.
            CmdB.CommandText = "SELECT " + GetDateFormat() + " AS RQ,* FROM SYS_AUTOID WHERE NAME='" + Replace(N, "'", "''") + "'"
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.CommandType = DbCommandType.Text
            Dim E As DbCommandExecuteResult = CmdB.Execute
            If E.ErrMsg = "" Then
                Dt = E.ReaderResult
                E.ReaderResult = Nothing : E = Nothing
                If Dt.Rows.Count > 0 Then
                    ' The date returned by the query replaces CurrentDate and drives the date part
                    ' of new ids.
                    CurrentDate = Dt.Rows(0)("RQ")
                    RQ = CDate(CurrentDate)
                    AID = Dt.Rows(0)("AID")
                    IDSET = Dt.Rows(0)("IDSET")
                    IDDATE = Dt.Rows(0)("IDDATE")
                    IDMAX = Dt.Rows(0)("IDMAX")
                    IDLEN = Dt.Rows(0)("IDLEN")
                    ISAGAIN = Dt.Rows(0)("ISAGAIN")
                    If Dt.Rows(0)("ENDDATE") IsNot Nothing AndAlso Not IsDBNull(Dt.Rows(0)("ENDDATE")) Then
                        ENDDATE = Dt.Rows(0)("ENDDATE")
                    End If

                    If ISAGAIN Then
                        If IDDATE = "无" Then
                            BL = GetAgainID(AID, 0, RS)
                        ElseIf IDDATE = "yy" Or IDDATE = "yyyy" Then
                            BL = GetAgainID(AID, 1, RS)
                        ElseIf IDDATE = "yyMM" Or IDDATE = "yyyyMM" Then
                            BL = GetAgainID(AID, 2, RS)
                        ElseIf IDDATE = "yyyyMd" Or IDDATE = "yyMMdd" Or IDDATE = "yyyyMMdd" Then
                            BL = GetAgainID(AID, 3, RS)
                        End If
                        A = Split(BL, ",")
                        ' The last element after splitting is not counted, which matches a list
                        ' ending in a comma.
                        For jj = 1 To A.Length - 1
                            AIDList.Add(AID)
                            AgainList.Add(A(jj - 1))
                        Next
                    End If

                    If ((A.Length - 1) < RS) Then
                        If ISAGAIN Then
                            ClearCmdB()
                            CmdB.CommandText = "A"
                            CmdB.CommandType = DbCommandType.Text
                            CmdB.ExecuteType = DbExecuteType.Transaction
                        End If
                        ' The stored IDMAX is used as-is for the first new id. Example: with
                        ' IDDATE equal to the no-date literal, IDMAX 7, RS 2 and nothing reused,
                        ' the counters 7 and 8 are used and SetAutoID stores 9.
                        For jj = 1 To RS - (A.Length - 1)
                            If IDDATE = "无" Then
                                If jj <> 1 Then
                                    IDMAX = IDMAX + 1
                                End If
                                DG = IDSET + Format(IDMAX, GetZero(IDLEN))
                            Else
                                ' When today's date, formatted with IDDATE, differs from ENDDATE
                                ' formatted the same way, numbering restarts at 1 for the first
                                ' new id. A NULL ENDDATE leaves the Date default (1 January
                                ' 0001), so in that case numbering also restarts.
                                If Not (Format(RQ, IDDATE) = Format(ENDDATE, IDDATE)) And jj = 1 Then
                                    IDMAX = 1
                                Else
                                    If jj <> 1 Then
                                        IDMAX = IDMAX + 1
                                    End If
                                End If
                                DG = IDSET + Format(RQ, IDDATE) + Format(IDMAX, GetZero(IDLEN))
                            End If
                            If ISAGAIN Then
                                With CmdB.Transaction
                                    Dim ti As New TransactionItem
                                    ti.CommandText = "INSERT INTO SYS_AGAINID(AID,AGAINID,AGAINDATE,ISLOCK) VALUES('" + Replace(AID, "'", "''") + "','" + Replace(DG, "'", "''") + "'," + GetDateTimeFormat() + ",'1')"
                                    ti.CommandType = DbCommandType.Text
                                    CmdB.Transaction.Add(ti)
                                End With
                            End If
                            BL = BL + DG + ","
                            AIDList.Add(AID)
                            AgainList.Add(DG)
                        Next
                        If ISAGAIN Then
                            Dim E2 As DbCommandExecuteResult = CmdB.Execute
                            If E2.ErrMsg <> "" Then
                                C1.WPF.C1MessageBox.Show(E2.ErrMsg, MsgT3 + "E2045")
                            End If
                        End If
                        SetAutoID(N, IDMAX + 1)
                    End If

                End If
            Else
                ' E2042 reports a failed SYS_AUTOID query; an unknown N returns no rows and yields
                ' an empty string without any message.
                C1.WPF.C1MessageBox.Show(E.ErrMsg, MsgT3 + "E2042")
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 + "E2049")
        End Try
        Return BL
    End Function

End Class
