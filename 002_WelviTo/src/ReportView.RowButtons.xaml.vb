' Handles the report view's row and attachment buttons: taking a camera picture, attaching files
' as hyperlinks, inserting and deleting rows in a detail table, opening the find window and
' closing the view. Each handler looks up the table or field under the current selection in the
' SYS_TABLE or SYS_TABLEFIELD metadata, and in a workflow also checks the task's "Edit" list.
' Workbook access is wrapped in ExcelView.GetLock/ReleaseLock, and the lock is released before any
' dialog or prompt is shown. Row edits follow a fixed order: detach RangeChanged, unprotect,
' UnMerge(True)/UnMergeField, change the rows, then UnMerge(False)/MergeField, recalculate,
' ResetPic/CopyOcx, protect again and reattach. State is shared across calls: TNA runs from
' B_InsertRowS to ResultRows, and Camera and B_Camera.Tag carry over from one camera click to the
' next.
Imports C1.WPF
Imports System
Imports System.Data
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Resources
Imports System.IO.IsolatedStorage
Imports System.IO
Imports System.IO.Path
Imports System.Security
Imports System.Windows.Ink
Imports System.Collections.ObjectModel
Imports WelviTo.ExcelLib
Imports WelviTo.WebSvr
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Charts
Imports SpreadsheetGear.Advanced.Cells

Partial Public Class ReportView
    Inherits UserControl
#Region "2015 05 18"
#End Region
    ''' <summary>The camera B_Camera runs, made on its first use.</summary>
    Private Camera As CameraDevice

    Private Sub B_Camera_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Camera.Click
        ' TYPE 3 blocks the camera with a warning.
        If TYPE = 3 Then
            C1MessageBox.Show(Application.Current.Resources("C_Add080"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The button works as a toggle and its caption is the state: the P_Add010 caption means no
        ' preview is running, and any other caption means the next click captures.
        If B_Camera.Content = CStr(Application.Current.Resources("P_Add010")) Then
            ' The checks B_Pic shares: the picture field under the selection, editable here. The
            ' camera's picture shows in CameraVideo until the second click takes it.
            Dim Pf As String = PicField()
            If Pf = "" Then Exit Sub
            B_Camera.Tag = Pf
            If Camera Is Nothing Then Camera = New CameraDevice
            Camera.Start()
            CameraVideo.Fill = Camera.Preview
            CameraVideo.Visibility = Visibility.Visible
            ' Once the caption changes, the next click no longer matches P_Add010 and takes the
            ' capture branch.
            B_Camera.Content = "拍摄"
        Else
            ' The frame goes into the picture field as B_Pic puts a chosen file there.
            Dim Frame() As Byte = If(Camera IsNot Nothing AndAlso Camera.IsRunning, Camera.Capture(CInt(CameraVideo.Width), CInt(CameraVideo.Height)), Nothing)
            If Camera IsNot Nothing Then Camera.Stop()
            B_Camera.Content = CStr(Application.Current.Resources("P_Add010"))
            CameraVideo.Visibility = Visibility.Collapsed
            ' Tag still holds the field that PicField returned on the first click, so the picture
            ' goes to the field chosen when the preview started.
            If Frame IsNot Nothing AndAlso B_Camera.Tag IsNot Nothing Then InsertPic(B_Camera.Tag.ToString, Frame)
        End If
    End Sub
    Private Sub B_File_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_File.Click
        Dim FR As Boolean
        Dim TT As String
        Dim rt As String = ""
        ExcelView.GetLock()
        Dim az As Integer = FileList.Count
        ' FileList is indexed from 1 here. The first file field whose range meets the selection
        ' wins, and rt stays "" when none does.
        For i As Integer = 1 To az
            If Range(FileList.Item(i)).Intersect(ExcelView.RangeSelection) IsNot Nothing Then
                rt = FileList.Item(i)
                Dim RX As Integer = ExcelView.RangeSelection.Row - Range(rt).Row
                FR = True
                Exit For
            End If
        Next
        ' In a workflow the field must appear in the task's "Edit" list, either through the "全部,"
        ' entry or as "<field>,". Each entry is matched with its trailing comma so that one field
        ' name inside another does not count.
        If IsWF = True Then
            Dim S1 As String = GetTaskFieldList("Edit")
            If InStr(S1, "全部,", CompareMethod.Binary) = 0 And InStr(S1, rt + ",", CompareMethod.Binary) = 0 Then
                FR = False
            End If
        End If
        ' On a failed check the lock taken above is released before the warning, because the
        ' method exits here.
        If FR = False Then
            ExcelView.ReleaseLock()
            C1MessageBox.Show(Application.Current.Resources("C_Add079"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The lock is released before the file dialog opens, so the workbook is not held while the
        ' user picks files. Each file then takes the lock again for its own write.
        If ExcelView.ActiveWorkbookSet.HasLock = True Then ExcelView.ReleaseLock()
        Dim Rows = From ROW As System.Data.Wpf.Sqlite.DataRow In Ds.Tables("SYS_TABLEFIELD").Rows Where _
                    ROW.Item("FIELDNAME") = rt
        If Rows.Count > 0 Then
            Dim TableType As Integer = Rows(0).Item("TABLETYPE")
            TT = Rows(0).Item("FPSUFFIX")
            Dim FpSize As Integer = Rows(0).Item("FPSIZE")
            Dim d As New Microsoft.Win32.OpenFileDialog
            ' The extension filter applies only when VerID is 3 and FPSUFFIX is not empty. An
            ' invalid pattern makes the Filter setter throw, and the handler then shows the
            ' message and stops.
            If VerID = 3 And TT <> "" Then
                Try
                    d.Filter = Application.Current.Resources("C_Add036") + "(" + TT + ")|" + TT
                Catch ex As Exception
                    C1MessageBox.Show(ex.Message, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End Try
            End If
            ' TABLETYPE 1 is a single-cell field, so only one file may be chosen. Other types take
            ' several files, one per row.
            If TableType = 1 Then
                d.Multiselect = False
            Else
                d.Multiselect = True
            End If
            d.ShowDialog()
            If d.FileNames IsNot Nothing Then
                For i As Integer = 1 To d.FileNames.Count
                    ' t2 and t3 are the positions of the last "." and "\" (kept as strings and
                    ' converted back by Mid). For "C:\a\photo.jpg", t2 = 11 and t3 = 5, so t4 =
                    ' "jpg" and t5 = "photo.jpg".
                    Dim t1 As String = d.FileNames(i - 1)
                    Dim t2 As String = InStrRev(t1, ".")
                    Dim t3 As String = InStrRev(t1, "\")
                    Dim t4 As String = Mid(t1, t2 + 1, t1.Length - t2)
                    Dim t5 As String = Mid(t1, t3 + 1, t1.Length - t3)
                    Dim ServerPath As String = System.IO.Directory.GetCurrentDirectory + "\ClientBin\"
                    System.IO.Directory.CreateDirectory(ServerPath)
                    ' The copy in ClientBin gets a new GUID name that keeps the original
                    ' extension, so two picks of the same file do not collide. File.Copy does not
                    ' overwrite and throws if the target exists.
                    Dim LocalPicName As String = Guid.NewGuid.ToString() & "." & t4
                    IO.File.Copy(t1, ServerPath + LocalPicName)
                    ExcelView.GetLock()
                    If TableType = 1 Then
                        ' The hyperlink points to its own cell. The GUID file name is kept as the
                        ' screen tip and the original file name is shown as the cell text.
                        Range(rt).Hyperlinks.Add(Range(rt), "", Range(rt).Address, LocalPicName, t5)
                    Else
                        Dim Ra As Integer = ExcelView.RangeSelection.Row
                        Dim Rb As Integer = Range(rt).Row
                        ' Row offsets inside the field are zero-based. With the field starting at
                        ' row 10 and the selection at row 12, file 1 goes to offset 2 (row 12) and
                        ' file 2 to offset 3 (row 13), so several files fill consecutive rows from
                        ' the selection down.
                        Dim Rc As Integer = Ra - Rb - 1 + i
                        Range(rt).Cells(Rc, 0).Hyperlinks.Add(Range(rt).Cells(Rc, 0), "", Range(rt).Cells(Rc, 0).Address, LocalPicName, t5)
                    End If
                    ExcelView.ReleaseLock()
                Next
            End If
        End If
    End Sub
    Private Sub B_InsertRow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_InsertRow.Click
        InsertRow()
    End Sub
    Private Sub InsertRow()
        Try
            Dim TID As String
            ExcelView.GetLock()
            Dim MyRange As SpreadsheetGear.IRange = Workbook.ActiveWorksheet.Range
            Dim Rows As System.Data.Wpf.Sqlite.DataTable = Ds.Tables("SYS_TABLE")
            TID = ""
            Dim TN As String = ""
            Dim TableType As Integer
            Dim FindField As Boolean
            Dim NotRC As Boolean
            Dim IsPosition As Boolean
            Dim IsRowSel As Boolean
            Dim RowsCopy As Integer
            ' RangeChanged is detached while rows are inserted and copied, so these edits do not
            ' reach ExcelView_RangeChanged. Both the success path and the Catch block attach it
            ' again.
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            If IsProtect = True Then ProtectExcel(False, ExcelView.ActiveWorkbook)
            For i As Integer = 1 To Rows.Rows.Count
                TableType = Rows.Rows(i - 1).Item("TABLETYPE")
                ' Only detail tables qualify, meaning TABLETYPE 2 (named by TABLENAME) and
                ' TABLETYPE 4 (named by its first SYS_TABLEFIELD row). A type-4 table with no
                ' fields, or any candidate name the workbook lacks, ends the search, which leaves
                ' FindField False.
                If TableType = 2 Or TableType = 4 Then
                    TID = Rows.Rows(i - 1).Item("TID").ToString
                    TN = Rows.Rows(i - 1).Item("TABLENAME").ToString
                    NotRC = Rows.Rows(i - 1).Item("NOTRC")
                    If TableType = 4 Then
                        Dim Rows1 = From ROW As System.Data.Wpf.Sqlite.DataRow In Ds.Tables("SYS_TABLEFIELD").Rows Where ROW.Item("TID") = TID
                        If Rows1.Count <= 0 Then Exit For
                        TN = Rows1(0).Item("FIELDNAME")
                    End If
                    If ExcelView.ActiveWorkbook.Names(TN) Is Nothing Then Exit For
                    If ExcelView.RangeSelection.Intersect(Range(TN)) Is Nothing = False Then
                        ' A selection that starts on the table's first row is handled apart. With
                        ' merged fields and a multi-row selection, the selection moves to its last
                        ' row. Otherwise IsRowSel makes the new row go below the selected first
                        ' row.
                        If ExcelView.RangeSelection.Row = Range(TN).Row Then
                            RowsCopy = ExcelView.RangeSelection.RowCount
                            If MbList.Count > 0 AndAlso RowsCopy > 1 Then
                                ExcelView.RangeSelection.Cells(RowsCopy - 1, 0).Select()
                            Else
                                IsRowSel = True
                            End If
                        End If
                        ' The selection must lie wholly inside the table's rows. With the table at
                        ' rows 10–14, a selection of rows 13–14 passes (13 + 2 <= 10 + 5), and
                        ' rows 14–15 fail.
                        If ExcelView.RangeSelection.Row >= Range(TN).Row And _
                            ExcelView.RangeSelection.Row + ExcelView.RangeSelection.RowCount <= Range(TN).Row + Range(TN).RowCount Then
                            If IsWF = True Then
                                ' In a workflow, inserting needs a "<table>I" entry in the task's
                                ' Edit list, whatever NOTRC says.
                                Dim sa() As String = Split(GetTaskFieldList("Edit"), ",")
                                If sa.Contains(TN & "I") = False Then
                                    NotRC = True
                                End If
                            End If
                            FindField = True
                            Exit For
                        End If
                    End If
                End If
            Next
            If FindField = False Then
                C1MessageBox.Show(Application.Current.Resources("C_Add076"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            ElseIf NotRC = True Then
                C1MessageBox.Show(Application.Current.Resources("C_Add077"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Else
                UnMergeField(ExcelView.ActiveWorkbook, MbList)
                ' The move to the last selected row is repeated after UnMergeField, which may have
                ' changed the selection.
                If MbList.Count > 0 AndAlso RowsCopy > 1 Then ExcelView.RangeSelection.Cells(RowsCopy - 1, 0).Select()
                If IsRowSel Then
                    Dim fr As SpreadsheetGear.IRange = ExcelView.RangeSelection.Cells(0, 0).EntireRow
                    RowsCopy = ExcelView.RangeSelection.RowCount
                    UnMerge(True, Workbook, MaList)
                    ' For a first-row selection, one blank row goes in directly below the first
                    ' selected row, and fr, that first row, is copied into it.
                    ExcelView.RangeSelection.Cells(0, 0).EntireRow.Offset(1, 0).Insert(SpreadsheetGear.InsertShiftDirection.Down)
                    fr.Copy(ExcelView.RangeSelection.Cells(0, 0).EntireRow.Offset(1, 0), SpreadsheetGear.PasteType.All, SpreadsheetGear.PasteOperation.None, False, False)
                    UnMerge(False, Workbook, MaList)
                    SpecialCells(fr, TN, "Const", "Clear", MbList, ExcelView.ActiveWorkbook)
                Else
                    Dim fr As SpreadsheetGear.IRange = ExcelView.RangeSelection.EntireRow
                    RowsCopy = ExcelView.RangeSelection.RowCount
                    UnMerge(True, Workbook, MaList)
                    ' Rows equal to the selection's height are inserted at the selection and push
                    ' its contents down by RowsCopy rows. fr.Offset(RowsCopy, 0) is therefore the
                    ' moved original block, which is copied back into the new rows. For rows 5–6,
                    ' the old contents sit at 7–8 and are copied into 5–6.
                    ExcelView.RangeSelection.EntireRow.Insert(SpreadsheetGear.InsertShiftDirection.Down)
                    fr.Offset(RowsCopy, 0).Copy(ExcelView.RangeSelection.EntireRow, SpreadsheetGear.PasteType.All, SpreadsheetGear.PasteOperation.None, False, False)
                    UnMerge(False, Workbook, MaList)
                    SpecialCells(fr, TN, "Const", "Clear", MbList, ExcelView.ActiveWorkbook)
                    ResetPic(TN)
                End If
                MergeField(ExcelView.ActiveWorkbook, MbList)
                ExcelView.ActiveWorkbookSet.Calculate()
            End If
            ' This runs whether or not the insert happened, so a failed check still re-protects,
            ' reattaches the handler and releases the lock.
            CopyOcx()
            If IsProtect = True Then ProtectExcel(True, ExcelView.ActiveWorkbook)
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            ExcelView.ReleaseLock()
        Catch ex As Exception
            If IsProtect = True Then ProtectExcel(True, ExcelView.ActiveWorkbook)
            ' Removing before adding leaves exactly one subscription, whether the failure came
            ' before or after the handler was reattached.
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            If ExcelView.ActiveWorkbookSet.HasLock = True Then ExcelView.ReleaseLock()
            ' Insert or copy errors about a partly merged cell get a specific hint about merged
            ' areas around the detail table. Any other error is shown as it is. Both carry the
            ' code E2081.
            If InStr(ex.Message, "Operation is not valid for a partial merged cell", CompareMethod.Binary) > 0 Then
                C1MessageBox.Show("明细表区域前后存在合并区域，请在管理数据表中指定此合并单元格地址。", MsgT3 + "E2081", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Else
                C1MessageBox.Show(ex.Message, MsgT3 + "E2081", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    Private Sub B_InsertRowS_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_InsertRowS.Click
        ' The detail table (TABLETYPE 2) under the selection, with the checks InsertRow makes (NOTRC,
        ' and in a workflow the "<table>I" right), is kept in TNA; ResultRows inserts the number of
        ' rows the user gives.
        Dim Rows As System.Data.Wpf.Sqlite.DataTable = Ds.Tables("SYS_TABLE")
        Dim NotRC As Boolean
        ' TNA is shared with ResultRows, which runs later from the prompt's callback. Here only
        ' TABLETYPE 2 tables are searched, and meeting the selection is enough, with no
        ' full-containment check.
        TNA = ""
        ExcelView.GetLock()
        For i As Integer = 1 To Rows.Rows.Count
            If Rows.Rows(i - 1).Item("TABLETYPE") = 2 Then
                Dim TN As String = Rows.Rows(i - 1).Item("TABLENAME").ToString
                If ExcelView.ActiveWorkbook.Names(TN) IsNot Nothing AndAlso ExcelView.RangeSelection.Intersect(Range(TN)) IsNot Nothing Then
                    TNA = TN
                    NotRC = Rows.Rows(i - 1).Item("NOTRC")
                    If IsWF = True AndAlso Split(GetTaskFieldList("Edit"), ",").Contains(TN & "I") = False Then NotRC = True
                    Exit For
                End If
            End If
        Next
        ' The lock is released before the prompt because ResultRows runs afterwards and takes the
        ' lock itself.
        ExcelView.ReleaseLock()
        If TNA = "" Then
            C1MessageBox.Show(Application.Current.Resources("C_Add076"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        ElseIf NotRC = True Then
            C1MessageBox.Show(Application.Current.Resources("C_Add077"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        Else
            ' The callback always passes OK, so ResultRows stops only on empty or non-numeric
            ' input.
            AskText("请输入要插入的行数：", "1", Sub(V As String) ResultRows(V, MessageBoxResult.OK))
        End If
    End Sub
    Private Sub ResultRows(ByVal input As String, ByVal result As MessageBoxResult)
        ' IsNumeric accepts values such as "2.5", and CInt below rounds them.
        If input = "" Or result = MessageBoxResult.Cancel Then Exit Sub
        If IsNumeric(input) = False Then
            C1MessageBox.Show(Application.Current.Resources("C_Add075"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ExcelView.GetLock()
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            If IsProtect = True Then ProtectExcel(False, ExcelView.ActiveWorkbook)
            Dim Rw As Integer = ExcelView.RangeSelection.Row
            Dim RwA As Integer = Range(TNA).Row
            Dim Rc As Integer
            Dim SS As String
            ' Row indexes are zero-based and SS uses one-based sheet rows. With the table at row
            ' 10 and input 3: if row 10 is selected, SS = "12:14" (just below the first row) and
            ' the template is table row 0. If row 13 is selected, SS = "14:16" (at the selection),
            ' the old row 13 moves to 16, and Rc = 13 + 3 − 10 = 6 points to it.
            If Rw = RwA Then
                SS = (Rw + 2).ToString + ":" + (Rw + CInt(input) + 1).ToString
                Rc = Rw - RwA
            Else
                SS = (Rw + 1).ToString + ":" + (Rw + CInt(input)).ToString
                Rc = Rw + CInt(input) - RwA
            End If
            UnMerge(True, Workbook, MaList)
            UnMergeField(ExcelView.ActiveWorkbook, MbList)
            ExcelView.ActiveWorksheet.Range(SS).EntireRow.Insert(SpreadsheetGear.InsertShiftDirection.Down)
            ' The template row is copied into all the new rows at once, after the insert has
            ' shifted it by the inserted count.
            ExcelView.ActiveWorksheet.Range(TNA).Cells(Rc, 0).EntireRow.Copy(ExcelView.ActiveWorksheet.Range(SS).EntireRow, SpreadsheetGear.PasteType.All, SpreadsheetGear.PasteOperation.None, False, False)
            UnMerge(False, Workbook, MaList)
            ' SpecialCells with "DConst" runs on the new rows when the first row was selected.
            ' Otherwise it runs on the block one row lower.
            If Rw = RwA Then
                SpecialCells(ExcelView.ActiveWorksheet.Range(SS).EntireRow, TNA, "DConst", "Clear", MbList, ExcelView.ActiveWorkbook)
            Else
                SpecialCells(ExcelView.ActiveWorksheet.Range(SS).Offset(1, 0).EntireRow, TNA, "DConst", "Clear", MbList, ExcelView.ActiveWorkbook)
            End If
            MergeField(ExcelView.ActiveWorkbook, MbList)
            ExcelView.ActiveWorkbookSet.Calculate()
            ResetPic(TNA)
            CopyOcx()
            If IsProtect = True Then ProtectExcel(True, ExcelView.ActiveWorkbook)
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            ExcelView.ReleaseLock()
        Catch ex As Exception
            If IsProtect = True Then ProtectExcel(True, ExcelView.ActiveWorkbook)
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            If ExcelView.ActiveWorkbookSet.HasLock = True Then ExcelView.ReleaseLock()
            If InStr(ex.Message, "Operation is not valid for a partial merged cell", CompareMethod.Binary) > 0 Then
                C1MessageBox.Show("明细表区域前后存在合并区域，请在管理数据表中指定此合并单元格地址。", MsgT3 + "E2082", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Else
                C1MessageBox.Show(ex.Message, MsgT3 + "E2082", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    Private Sub B_DeleteRow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_DeleteRow.Click
        ExcelView.GetLock()
        Dim MyRange As SpreadsheetGear.IRange = Workbook.ActiveWorksheet.Range
        Dim Rows As System.Data.Wpf.Sqlite.DataTable = Ds.Tables("SYS_TABLE")
        Dim TN As String = ""
        ' The sheet is unprotected before the search, and it is protected again at the end on
        ' every path, including when the table checks fail.
        If IsProtect = True Then ProtectExcel(False, ExcelView.ActiveWorkbook)
        Dim FindField As Boolean
        Dim NotRC As Boolean
        Dim IsOCX As Boolean
        Dim IsPosition As Boolean
        For i As Integer = 1 To Rows.Rows.Count
            If Rows.Rows(i - 1).Item("TABLETYPE") = 2 Then
                TN = Rows.Rows(i - 1).Item("TABLENAME").ToString
                NotRC = Rows.Rows(i - 1).Item("NOTRC")
                If ExcelView.RangeSelection.Intersect(Range(TN)) Is Nothing = False Then
                    ' A selection that starts on the table's first row makes FindOcx run on the
                    ' table before the rows go.
                    If ExcelView.RangeSelection.Row = Range(TN).Row Then
                        IsPosition = True
                    End If
                    If ExcelView.RangeSelection.Row >= Range(TN).Row And _
                               ExcelView.RangeSelection.Row + ExcelView.RangeSelection.RowCount <= Range(TN).Row + Range(TN).RowCount Then
                        If IsWF = True Then
                            Dim sa() As String = Split(GetTaskFieldList("Edit"), ",")
                            ' In a workflow, deleting needs a "<table>D" entry in the task's Edit
                            ' list.
                            If sa.Contains(TN & "D") = False Then
                                NotRC = True
                            End If
                        End If
                        FindField = True
                        Exit For
                    End If
                End If
            End If
        Next
        If FindField = False Then
            C1MessageBox.Show(Application.Current.Resources("C_Add072"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        ElseIf NotRC = True Then
            C1MessageBox.Show(Application.Current.Resources("C_Add073"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        Else
            ' The table keeps at least two rows. If the deletion would leave fewer, one or two
            ' rows are inserted first from the last selected row. For a 3-row table, selecting 2
            ' rows adds one row, and selecting all 3 adds two rows, so 2 rows remain after the
            ' delete.
            If ExcelView.RangeSelection.RowCount + 2 > Range(TN).RowCount Then
                Dim ard As String = ExcelView.RangeSelection.Address
                If (Range(TN).RowCount - ExcelView.RangeSelection.RowCount) = 1 Then
                    ExcelView.RangeSelection.Cells(ExcelView.RangeSelection.RowCount - 1, 0).Select()
                    InsertRow()
                Else
                    ExcelView.RangeSelection.Cells(ExcelView.RangeSelection.RowCount - 1, 0).Select()
                    InsertRow()
                    InsertRow()
                End If
                ' The original selection is restored from its address so that the delete removes
                ' the rows the user chose. The sheet is unprotected again because each InsertRow
                ' call protects it on exit.
                Range(ard).Select()
                If IsProtect = True Then ProtectExcel(False, ExcelView.ActiveWorkbook)
            End If
            Try
                If IsPosition = True Then FindOcx(TN)
                UnMerge(True, Workbook, MaList)
                UnMergeField(ExcelView.ActiveWorkbook, MbList)
                ' The selected whole rows are deleted between the unmerge and merge calls. Errors
                ' are reported with the code E2083 and do not skip the cleanup below.
                ExcelView.RangeSelection.EntireRow.Delete()
                UnMerge(False, Workbook, MaList)
                MergeField(ExcelView.ActiveWorkbook, MbList)
                ResetPic(TN)
            Catch ex As Exception
                If InStr(ex.Message, "Operation is not valid for a partial merged cell", CompareMethod.Binary) > 0 Then
                    C1MessageBox.Show("明细表区域前后存在合并区域，请在管理数据表中指定此合并单元格地址。", MsgT3 + "E2083", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Else
                    C1MessageBox.Show(ex.Message, MsgT3 + "E2083", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            End Try
        End If
        CopyOcx()
        If IsProtect = True Then ProtectExcel(True, ExcelView.ActiveWorkbook)
        ExcelView.ReleaseLock()
    End Sub
    Private Sub B_Find_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Find.Click
        Dim FindWin As New C1.WPF.C1Window
        Dim c As New ChildFind
        FindWin.Style = CType(Application.Current.Resources("C1WindowStyle"), Style)
        FindWin.Header = CStr(Application.Current.Resources("P_Add016"))
        ' ChildFind receives the workbook to search and its own host window. The window has a
        ' fixed size, cannot be resized, minimized or maximized, and opens modally.
        c.EW = Workbook
        c.W = FindWin
        c.Width = 360
        c.Height = 235
        FindWin.Content = c
        FindWin.ShowMaximizeButton = False
        FindWin.ShowMinimizeButton = False
        FindWin.IsResizable = False
        FindWin.CenterOnScreen()
        FindWin.ShowModal()
    End Sub
    Private Sub B_Close_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Close.Click
        ' A view running as a sub view ignores Close.
        If IsSub = True Then Exit Sub
        ExcelView.GetLock()
        ' IsModified is read under the lock and decides the branches below.
        Dim msr As Boolean = ExcelView.ActiveWorkbook.IsModified
        ExcelView.ReleaseLock()
        ' With no close prompt configured, or in a workflow outside TYPE 3, the save question is
        ' decided here. Otherwise a modified view outside TYPE 3 goes straight to CloseEvent, and
        ' any other view closes.
        If IsCloseMsg = False Or (IsWF = True And TYPE <> 3) Then
            If IsWF = True Then
                If IsCloseSave = False Then
                    ' C1MessageBox returns at once, and the answer is handled by R_Clos or
                    ' R_Clos1. With IsCloseSave set, NodeSubmit or CloseEvent runs without asking.
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add019"), MsgT1, C1MessageBoxButton.OKCancel, C1MessageBoxIcon.Question, AddressOf R_Clos)
                Else
                    NodeSubmit(6, True)
                End If
            Else
                If msr = True Then
                    If IsCloseSave = False Then
                        If MsgTip <> "" Then
                            ' A non-empty MsgTip replaces the default C_Add020 question.
                            C1.WPF.C1MessageBox.Show(MsgTip, MsgT1, C1MessageBoxButton.OKCancel, C1MessageBoxIcon.Question, AddressOf R_Clos1)
                        Else
                            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add020"), MsgT1, C1MessageBoxButton.OKCancel, C1MessageBoxIcon.Question, AddressOf R_Clos1)
                        End If
                    Else
                        CloseEvent(6, False)
                    End If
                Else
                    CloseView()
                End If
            End If
        Else
            If msr = True And TYPE <> 3 Then
                CloseEvent(6, False)
            Else
                CloseView()
            End If
        End If
    End Sub
End Class
