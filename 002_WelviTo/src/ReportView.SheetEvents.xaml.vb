' Handles the spreadsheet control's events for the report view: closing the window, cell editing,
' keys and mouse clicks, selection and range changes, form-control clicks and recalculation. Most
' handlers read the workbook only between GetLock and ReleaseLock, and they share form state such
' as [TYPE], VerID, IsWF, SheetName and MLBU. A selection change hides the date and list panels,
' may start editing shadow-font unlocked cells, switches protection for the filter header row, and
' then shows the date, hyperlink and list popups. It also sets MLBU to 1 so that the mouse release
' ending the same click is skipped once. Edits to named cells that WhereList refers to run
' ExeFormula, button shapes run ExeFormula stages before the upload handling, and recalculation
' redraws the barcode pictures queued in KBModule's GmaBH, GmaVA and GmaGZ lists.
Imports System.Data.Wpf.Sqlite
Imports System.Data.Wpf
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Data
Imports SpreadsheetGear.Windows.Controls
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Formatting
Imports Newtonsoft.Json

Partial Public Class ReportView
    Inherits UserControl

    Private Sub GetAgentUser()
        Dim i As Integer
        i = Ds.Tables("SYS_USER").Rows.Count
    End Sub

    ''' <summary>
    ''' Window-closing handler. Sub views (IsSub) return at once and close normally, and test mode
    ''' closes through CloseEvent(0, False) without asking. Only when JM is "1" and neither QL nor
    ''' UR is set does the handler decide anything itself, and in that block it always cancels the
    ''' window close. Closing is then left to CloseView, CloseEvent or NodeSubmit, called directly
    ''' or from the R_Clos and R_Clos1 prompt callbacks. When JM is any other value, the window
    ''' closes with no modification check.
    ''' </summary>
    Private Sub WindowClose(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        '关闭视图时，检查是否修改，提示是否保存
        If IsSub Then Exit Sub
        ' The lock is held only while IsModified is read, so every prompt below runs with the
        ' workbook unlocked.
        ExcelView.GetLock()
        Dim IsModified As Boolean = ExcelView.ActiveWorkbook.IsModified
        ExcelView.ReleaseLock()
        If Test Then
            CloseEvent(0, False)
            Exit Sub
        End If
        If JM = "1" And Not QL And Not UR Then
            ' The prompt path runs when IsCloseMsg is off, or for a workflow form whose TYPE is
            ' not 3 even when IsCloseMsg is on.
            If Not IsCloseMsg Or (IsWF And [TYPE] <> 3) Then
                ' Workflow forms prompt or submit whether or not the sheet was modified.
                If IsWF Then
                    If Not IsCloseSave Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add019"), KBModule.MsgT1,
                                            C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Question, AddressOf R_Clos)
                    Else
                        ' With IsCloseSave set, the question is skipped and the task is submitted
                        ' directly with stage 6 and True.
                        NodeSubmit(6, True)
                    End If
                Else
                    ' Non-workflow forms without changes close straight away through CloseView.
                    If IsModified Then
                        If Not IsCloseSave Then
                            ' A non-empty MsgTip replaces the default C_Add020 question; both
                            ' versions answer through R_Clos1.
                            If MsgTip <> "" Then
                                C1.WPF.C1MessageBox.Show(MsgTip, KBModule.MsgT1,
                                            C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Question, AddressOf R_Clos1)
                            Else
                                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add020"), KBModule.MsgT1,
                                            C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Question, AddressOf R_Clos1)
                            End If

                        Else
                            ' With IsCloseSave set, the sheet is saved and closed without asking.
                            CloseEvent(6, False)
                        End If

                    Else
                        CloseView()
                    End If
                End If
            Else
                ' With IsCloseMsg set there is no prompt: a modified sheet (TYPE not 3) goes through
                ' CloseEvent(6), which saves only in a workflow.
                If IsModified And [TYPE] <> 3 Then
                    CloseEvent(6, False)
                Else
                    CloseView()
                End If
            End If
            ' Reached by every path inside the JM block, so the window itself never closes here;
            ' the calls above or the prompt callbacks close the view.
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Answer to the close prompt of a workflow task (C_Add019), from WindowClose or B_Close:
    ''' Yes (OK) submits the task and closes; anything else leaves the form open.
    ''' </summary>
    Private Sub R_Clos(ByVal a As System.Windows.MessageBoxResult)
        Select Case a
            Case MessageBoxResult.Yes, MessageBoxResult.OK
                NodeSubmit(6)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Answer to the save-and-close prompt (MsgTip or C_Add020), from WindowClose or B_Close: Yes
    ''' (OK) saves and closes, No closes without saving, Cancel leaves the form open.
    ''' </summary>
    Private Sub R_Clos1(ByVal a As System.Windows.MessageBoxResult)
        Select Case a
            Case MessageBoxResult.Yes, MessageBoxResult.OK
                CloseEvent(6)
            Case MessageBoxResult.No
                CloseEvent(0)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Before a cell enters edit mode, line breaks are stripped from the clipboard text so that a
    ''' paste stays on one line; for example "A" newline "B" becomes "AB". Any clipboard exception
    ''' is swallowed so that editing still starts.
    ''' </summary>
    Private Sub ExcelView_CellBeginEdit(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.CellBeginEditEventArgs) Handles ExcelView.CellBeginEdit
        Try
            Clipboard.SetText(Clipboard.GetText.Replace(Environment.NewLine, ""))
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the control's error dialog before it appears. The caption always becomes MsgT1, and
    ''' some messages are replaced, suppressed through e.Handled, or swapped for the selection's own
    ''' validation text.
    ''' </summary>
    Private Sub ExcelView_ShowError(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.ShowErrorEventArgs) Handles ExcelView.ShowError
        e.Caption = KBModule.MsgT1

        ' InStr compares case-sensitively here, so both spellings are tested. The lock message
        ' becomes the C_Add021 resource and is suppressed whenever IsErrMsg is True.
        If InStr(e.Message, "locked") > 0 Or InStr(e.Message, "Locked") > 0 Then
            e.Message = Application.Current.Resources("C_Add021")
            e.Handled = IsErrMsg
        End If
        ' Messages about the DOM/script bridge being disabled, in Chinese text or as the
        ' HtmlPage_NotEnabled key, are dropped without a dialog.
        If InStr(e.Message, "已禁用 DOM/脚本桥") > 0 Or InStr(e.Message, "HtmlPage_NotEnabled") > 0 Then
            e.Handled = True
        End If
        ' For messages containing "button", the default dialog is always suppressed. When the
        ' selection's validation alert style is Stop, that validation's own title and message are
        ' shown instead, and the answer is ignored.
        If InStr(e.Message, "button") > 0 Then
            e.Handled = True
            If ExcelView.RangeSelection.Validation.AlertStyle = ValidationAlertStyle.Stop Then
                Dim msg As String = ExcelView.RangeSelection.Validation.ErrorMessage
                Dim Title As String = ExcelView.RangeSelection.Validation.ErrorTitle
                C1.WPF.C1MessageBox.Show(msg,
                   Title, C1.WPF.C1MessageBoxButton.YesNoCancel, C1.WPF.C1MessageBoxIcon.Error,
                   Sub(a As System.Windows.MessageBoxResult)
                       Select Case a
                           Case MessageBoxResult.OK

                       End Select
                   End Sub)
            End If
        End If
        ' These replacements match whole English phrases, so a differently worded message passes
        ' through unchanged. They run on whatever text is left, even for messages already marked
        ' handled.
        e.Message = Replace(e.Message, "Operation is not valid for a partial merged cell.", Application.Current.Resources("C_Add022"))
        e.Message = Replace(e.Message, "Operation cannot be performed on a protected worksheet.", Application.Current.Resources("C_Add023"))
        e.Message = Replace(e.Message, "Invalid formula.", Application.Current.Resources("C_Add024"))

    End Sub

    ''' <summary>
    ''' Space on a cell that is not being edited starts editing instead of typing a space. Right
    ''' Ctrl reopens the date and list popups for the current cell. Both keys are marked handled.
    ''' </summary>
    Private Sub ExcelView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles ExcelView.KeyDown
        If e.Key = Key.Space AndAlso Not ExcelView.IsEditing Then
            ExcelView.BeginEdit()
            e.Handled = True
        ElseIf e.Key = Key.RightCtrl Then
            DateTimeShow()
            ListViewShow()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' After each key release, the selection is passed to MoveNextField under the lock. If that
    ''' throws, the lock is released only when it is still held, so a failure does not leave the
    ''' workbook set locked.
    ''' </summary>
    Private Sub ExcelView_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles ExcelView.KeyUp
        Try
            ExcelView.GetLock()
            Dim Cells3 As IRange = ExcelView.RangeSelection
            MoveNextField(Cells3, e)
            ExcelView.ReleaseLock()
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
        End Try

    End Sub

    Private Sub ExcelView_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ExcelView.MouseLeftButtonUp
        '//全选工作表，也会触发一次事件，所以增加一个变量MLBU，只出发第一次
        Try
            ' The clicked element's type name and its parent's type name tell cell clicks apart
            ' from clicks on rectangles, paths, borders or text blocks. OriginalSource is read
            ' late-bound, and any failure, such as a source without Parent, is swallowed by the
            ' Catch.
            Dim s As String = e.OriginalSource.GetType.ToString
            Dim ss As String = e.OriginalSource.Parent.GetType.ToString
            ExcelView.GetLock()
            Dim HyperCount As Integer = ExcelView.RangeSelection.Hyperlinks.Count
            ExcelView.ReleaseLock()
            ' A single click with MLBU at 0 on anything but those four element types opens all
            ' three popups. The ElseIf repeats the same condition, so it only catches the four
            ' element types; for those, only a text block outside a sheet tab opens hyperlinks,
            ' and only when the selection has any.
            If e.ClickCount = 1 And MLBU = 0 Then
                If s <> "System.Windows.Shapes.Rectangle" And s <> "System.Windows.Shapes.Path" And s <> "System.Windows.Controls.Border" And s <> "System.Windows.Controls.TextBlock" Then
                    HyperLinkShow()
                    DateTimeShow()
                    ListViewShow()
                ElseIf e.ClickCount = 1 And MLBU = 0 Then
                    If ss <> "SpreadsheetGear.Windows.Controls.SheetTab" Then
                        If s = "System.Windows.Controls.TextBlock" Then
                            If HyperCount > 0 Then
                                HyperLinkShow()
                            End If
                        End If
                    End If

                End If
            End If
            ' Cleared on every pass, so after RangeSelectionChanged sets MLBU to 1, exactly one
            ' mouse release is skipped.
            MLBU = 0
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Records the sheet being left, so RangeSelectionChanged can tell that the first selection
    ''' event after a tab switch belongs to a different sheet.
    ''' </summary>
    Private Sub ExcelView_ActiveTabChanging(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.ActiveTabChangingEventArgs) Handles ExcelView.ActiveTabChanging
        SheetName = ExcelView.ActiveSheet.Name

    End Sub

    ''' <summary>
    ''' Runs on every selection change. IsEdit records whether the new cell went straight into edit
    ''' mode; if it did, the clipboard, protection and popup steps further down are skipped.
    ''' </summary>
    Private Sub ExcelView_RangeSelectionChanged(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.RangeSelectionChangedEventArgs) Handles ExcelView.RangeSelectionChanged
        Dim IsEdit As Boolean = False

        If [TYPE] <> 3 Then
            If DatePanel.Visibility = Visibility.Visible Then
                DatePanel.Visibility = Visibility.Collapsed
            End If
            If ComboPanel.Visibility = Visibility.Visible Then
                ComboPanel.Visibility = Visibility.Collapsed
            End If
        End If
        ExcelView.GetLock()

        If [TYPE] <> 3 Then
            ' A cell marked by a shadow font and not locked starts editing as soon as it is
            ' selected. This only happens when TYPE is not 3.
            If ExcelView.RangeSelection.Font.Shadow And Not ExcelView.RangeSelection.Locked Then
                IsEdit = True
                ExcelView.BeginEdit()

            End If
        End If
        ExcelView.ReleaseLock()
        If Not IsEdit Then
            ' With VerID 3, every selection that is not being edited turns on the control's edit
            ' commands and the copy and paste menu items, then calls SetClip.
            If VerID = 3 Then
                ExcelView.AllowEditCommands = True
                ExcelCopyItem.IsEnabled = True
                ExcelPasteItem.IsEnabled = True
                ExcelPasteValue.IsEnabled = True
                SetClip()
            End If

        End If

        If [TYPE] <> 3 Then '设置筛选行的保护.当选中当前用户可见的筛选栏时，不保护，不可见的筛选行，保护；
            If Not IsEdit Then
                If ExcelView.ActiveWorksheet.AutoFilterMode Then
                    If IsProtect Then
                        ' When the selection touches the header row of the AutoFilter range, from
                        ' its first to its last column, the workbook is unprotected and the loop
                        ' stops. For example, filter range A3:F20 gives header A3:F3, and
                        ' selecting C3 unprotects. Otherwise protection is reapplied while
                        ' IsProtect is set.
                        For i As Integer = 1 To ExcelView.ActiveWorksheet.AutoFilter.Filters.Count
                            Dim Rg As IRange = ExcelView.ActiveWorksheet.AutoFilter.Range
                            If Not ExcelView.ActiveWorksheet.Range(Rg.Cells(0, 0).Address & ":" & Rg.Cells(0, Rg.ColumnCount - 1).Address).Intersect(e.RangeSelection) Is Nothing Then
                                KBModule.ProtectExcel(False, ExcelView.ActiveWorkbook)
                                Exit For
                            End If
                            If IsProtect Then KBModule.ProtectExcel(True, ExcelView.ActiveWorkbook)
                        Next
                    End If
                End If
            End If
        End If

        ' On the first selection after a tab switch, SheetName still holds the old sheet. It is
        ' updated, and the handler returns before any popup opens. A SheetName of Nothing skips
        ' this check.
        If Not SheetName Is Nothing Then
            If SheetName <> ExcelView.ActiveSheet.Name Then
                SheetName = ExcelView.ActiveSheet.Name
                Exit Sub
            End If
        End If
        If [TYPE] <> 3 Then
            If Not IsEdit Then
                DateTimeShow()
            End If
        End If
        ' The mouse-up handler is detached, hyperlinks are shown, MLBU is set to 1 and the handler
        ' is attached again. Removing before adding keeps a single subscription, and MLBU makes
        ' the release ending this click skip its popups.
        If Not IsEdit Then
            RemoveHandler ExcelView.MouseLeftButtonUp, AddressOf ExcelView_MouseLeftButtonUp
        End If

        If Not IsEdit Then
            HyperLinkShow()
            MLBU = 1
            AddHandler ExcelView.MouseLeftButtonUp, AddressOf ExcelView_MouseLeftButtonUp
        End If
        If Not IsEdit Then

            ListViewShow()
        End If
    End Sub

    ''' <summary>
    ''' Finds a name for the changed cell: its own name, its merge area's name, or, when WhereList
    ''' has entries, an intersecting workbook name. The name is wrapped as "本报表.[name]" ("this
    ''' report"), and if any WhereList entry contains that text, ExeFormula(1, 3, text, address)
    ''' runs once. For example, a cell named F_QTY gives "本报表.[F_QTY]". Every exception is
    ''' swallowed.
    ''' </summary>
    Public Sub ExcelView_RangeChanged(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.RangeChangedEventArgs) Handles ExcelView.RangeChanged
        '只处理区或Range名称为单元格的,计算,其他的在保存时处理;
        Dim SC As String = ""
        Dim SF As String = ""
        Try
            ' Only a merged range whose top-left cell holds a value uses the merge area's address
            ' and name. A merged range with an empty top-left cell falls to the plain-range
            ' branch.
            If e.Range.MergeCells AndAlso Not e.Range.Cells(0, 0).Value Is Nothing Then
                SF = e.Range.MergeArea.Address
                If e.Range.MergeArea.Name Is Nothing Then
                    If WhereList.Count > 0 Then
                        For i As Integer = 0 To ExcelView.ActiveWorkbook.Names.Count - 1
                            If Not ExcelView.ActiveWorkbook.Names(i).RefersToRange Is Nothing Then
                                If Not ExcelView.ActiveWorkbook.Names(i).RefersToRange.Intersect(e.Range) Is Nothing Then
                                    ' Each intersecting name overwrites SC, and the loop stops
                                    ' early at a name starting with "F_". Without such a name, the
                                    ' last match in Names order wins.
                                    SC = "[" & ExcelView.ActiveWorkbook.Names(i).RefersToRange.Name.ToString & "]"
                                    If Left(SC, 3) = "[F_" Then Exit For
                                End If
                            End If
                        Next

                    End If

                    ' Unnamed cells with no intersecting name, or any unnamed cell while WhereList
                    ' is empty, leave the handler with nothing run.
                    If SC = "" Then
                        Exit Sub
                    End If
                Else

                    SC = "[" & e.Range.MergeArea.Name.ToString & "]"
                End If
            Else
                SF = e.Range.Address
                If e.Range.Name Is Nothing Then

                    If WhereList.Count > 0 Then
                        For i As Integer = 0 To ExcelView.ActiveWorkbook.Names.Count - 1
                            If Not ExcelView.ActiveWorkbook.Names(i).RefersToRange Is Nothing Then
                                If Not ExcelView.ActiveWorkbook.Names(i).RefersToRange.Intersect(e.Range) Is Nothing Then
                                    SC = "[" & ExcelView.ActiveWorkbook.Names(i).RefersToRange.Name.ToString & "]"
                                    If Left(SC, 3) = "[F_" Then Exit For
                                End If
                            End If
                        Next

                    End If

                    If SC = "" Then
                        Exit Sub
                    End If
                Else
                    SC = "[" & e.Range.Name.ToString & "]"

                End If
            End If
            SC = "本报表." & SC

            ' WhereList is read from index 1 to Count. Only the first entry containing the name
            ' triggers the calculation, with SF holding the changed address.
            For i As Integer = 1 To WhereList.Count
                If InStr(WhereList(i), SC) > 0 Then
                    ExeFormula(1, 3, SC, SF)
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' After a validated cell is edited, an empty error title is set to MsgT1 and an empty error
    ''' message to C_Add027 for list validation or C_Add028 for other types. Text that is already
    ''' set is kept.
    ''' </summary>
    Private Sub ExcelView_CellEndEdit(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.CellEndEditEventArgs) Handles ExcelView.CellEndEdit
        If e.ActiveCell.HasValidation Then
            If e.ActiveCell.Validation.Type = ValidationType.List Then
                If e.ActiveCell.Validation.ErrorTitle = "" Then e.ActiveCell.Validation.ErrorTitle = KBModule.MsgT1
                If e.ActiveCell.Validation.ErrorMessage = "" Then
                    e.ActiveCell.Validation.ErrorMessage = Application.Current.Resources("C_Add027")
                End If
            Else
                If e.ActiveCell.Validation.ErrorTitle = "" Then e.ActiveCell.Validation.ErrorTitle = KBModule.MsgT1
                If e.ActiveCell.Validation.ErrorMessage = "" Then
                    e.ActiveCell.Validation.ErrorMessage = Application.Current.Resources("C_Add028")
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' For a button or label, the shape is stored in Shape and ExeFormula runs stages 1, 5, 2 and 8
    ''' with code 4 and the shape's name. A False from any stage ends the click. The rest of the
    ''' handler runs only for VerID 3.
    ''' </summary>
    Private Sub ExcelView_ShapeAction(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.ShapeActionEventArgs) Handles ExcelView.ShapeAction
        Select Case e.Shape.FormControlType
            Case SpreadsheetGear.Shapes.FormControlType.Button, SpreadsheetGear.Shapes.FormControlType.Label
                Dim sn As String = e.Shape.Name
                Shape = e.Shape
                If Not ExeFormula(1, 4, sn, "") Then Exit Sub
                If Not ExeFormula(5, 4, sn, "") Then Exit Sub
                If Not ExeFormula(2, 4, sn, "") Then Exit Sub
                If Not ExeFormula(8, 4, sn, "") Then Exit Sub

                ' A name containing "#跳转" ("jump") with text after "=" sets KBModule.IsOpen and
                ' closes the form through B_Close_Click. A name with no "=" part falls through to
                ' the upload handling.
                If InStr(sn, "#跳转") > 0 And VerID = 3 Then
                    Dim A() = Split(sn, "=")
                    If A.Length > 1 Then
                        Dim B() = Split(A(1), "|")
                        KBModule.IsOpen = True
                        B_Close_Click(New Object, New RoutedEventArgs)
                        Exit Sub
                    End If
                End If


        End Select

        If VerID <> 3 Then Exit Sub
        Dim Range As IRange
        Dim sss As String
        Dim ShapeType As SpreadsheetGear.Shapes.FormControlType
        ' Read under the lock: the merge area of the shape's top-left cell is the cell the button
        ' sits on.
        ExcelView.GetLock()
        Range = e.Shape.TopLeftCell.MergeArea
        sss = e.Shape.Name
        ShapeType = e.Shape.FormControlType
        ExcelView.ReleaseLock()
        Select Case ShapeType
            Case SpreadsheetGear.Shapes.FormControlType.Button, SpreadsheetGear.Shapes.FormControlType.Label

                ' The "上传附件" ("upload attachment") button looks for the FileList field whose range
                ' covers the button's cell or the cell to its left, selects it and records the
                ' field name in sr.
                If sss = "上传附件" Then
                    Dim sr As String = ""
                    Dim IsTrue As Boolean
                    ExcelView.GetLock()
                    For i As Integer = 1 To FileList.Count

                        ' The Offset(0, -1) test lets a button placed just right of a field still
                        ' match; for example, a button on D5 matches a field covering C5.
                        If Not Me.Range(FileList(i)).Intersect(Range) Is Nothing Then

                            ' Detaching around Select stops RangeSelectionChanged from opening
                            ' popups or changing protection for this selection made in code.
                            RemoveHandler ExcelView.RangeSelectionChanged, AddressOf ExcelView_RangeSelectionChanged
                            Range.Select()
                            AddHandler ExcelView.RangeSelectionChanged, AddressOf ExcelView_RangeSelectionChanged
                            sr = FileList(i)
                            Dim sn As Integer = ExcelView.RangeSelection.Row - Me.Range(sr).Row

                            IsTrue = True
                            Exit For
                        ElseIf Not Me.Range(FileList(i)).Intersect(Range.Offset(0, -1)) Is Nothing Then
                            RemoveHandler ExcelView.RangeSelectionChanged, AddressOf ExcelView_RangeSelectionChanged
                            Range.Offset(0, -1).Select()
                            AddHandler ExcelView.RangeSelectionChanged, AddressOf ExcelView_RangeSelectionChanged
                            sr = FileList(i)
                            Dim sn As Integer = ExcelView.RangeSelection.Row - Me.Range(sr).Row

                            IsTrue = True
                            Exit For
                        End If
                    Next
                    ' In a workflow, the task's edit list must contain "全部," ("all,") or the field
                    ' name; otherwise the upload is refused.
                    If IsWF Then
                        Dim sf As String = GetTaskFieldList("Edit")
                        If InStr(sf, "全部,") = 0 And InStr(sf, sr) = 0 Then
                            IsTrue = False
                        End If
                    End If

                    ' The lock is released before the error box, and the handler stops.
                    If Not IsTrue Then
                        ExcelView.ReleaseLock()
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add029"), KBModule.MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                        Exit Sub
                    End If
                    If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
                    ' Looks up the field's attachment definition: STAUS "1", ISED True, REMARK
                    ' "附件" ("attachment") and TID equal to the matched field. Type, suffix and
                    ' size come from the first match.
                    Dim FieldList As IEnumerable(Of System.Data.Wpf.Sqlite.DataRow) = From n In Ds.Tables("SYS_TABLEFIELD").Rows Where n.Item("STAUS") = "1" And n.Item("ISED") = True And n.Item("REMARK") = "附件" And n.Item("TID") = sr

                    If FieldList.Count > 0 Then
                        Dim TABLETYPE As Integer = FieldList(0).Item("TABLETYPE")
                        Dim FPSUFFIX As String = FieldList(0).Item("FPSUFFIX")
                        Dim FPSIZE As Integer = FieldList(0).Item("FPSIZE")
                    End If
                ElseIf sss = "上传图片" Then
                    Dim sr As String = ""
                    Dim IsTrue As Boolean
                    For i As Integer = 1 To ImgList.Count

                        If Not Me.Range(ImgList(i)).Intersect(Range) Is Nothing Then
                            RemoveHandler ExcelView.RangeSelectionChanged, AddressOf ExcelView_RangeSelectionChanged
                            Range.Select()
                            AddHandler ExcelView.RangeSelectionChanged, AddressOf ExcelView_RangeSelectionChanged
                            sr = ImgList(i)
                            Dim s As String = ExcelView.RangeSelection.Address
                            Dim sn As Integer = ExcelView.RangeSelection.Row - Me.Range(sr).Row

                            IsTrue = True
                            Exit For
                        ElseIf Not Me.Range(ImgList(i)).Intersect(Range.Offset(0, -1)) Is Nothing Then
                            RemoveHandler ExcelView.RangeSelectionChanged, AddressOf ExcelView_RangeSelectionChanged
                            Range.Offset(0, -1).Select()
                            AddHandler ExcelView.RangeSelectionChanged, AddressOf ExcelView_RangeSelectionChanged
                            sr = ImgList(i)
                            Dim s As String = ExcelView.RangeSelection.Address

                            Dim sn As Integer = ExcelView.RangeSelection.Row - Me.Range(sr).Row

                            IsTrue = True
                            Exit For
                        End If
                    Next
                    If Not IsTrue Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add032"), KBModule.MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                        Exit Sub
                    End If
                    Dim FieldList As IEnumerable(Of System.Data.Wpf.Sqlite.DataRow) = From n In Ds.Tables("SYS_TABLEFIELD").Rows Where n.Item("STAUS") = "1" And n.Item("ISED") = True And n.Item("REMARK") = "图片" And n.Item("TID") = sr
                    If FieldList.Count > 0 Then

                        Dim TABLETYPE As Integer = FieldList(0).Item("TABLETYPE")
                        Dim FPSUFFIX As String = FieldList(0).Item("FPSUFFIX")
                        Dim FPSIZE As Integer = FieldList(0).Item("FPSIZE")
                        ' DATATYPEID 4 sets FileType to 1 and 7 sets it to 2. Any other value
                        ' leaves FileType as it was.
                        If FieldList(0).Item("DATATYPEID") = 4 Then
                            FileType = 1
                        ElseIf FieldList(0).Item("DATATYPEID") = 7 Then
                            FileType = 2
                        End If


                        If FieldList(0).Item("ISEDIT") = False Then
                            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add033"), KBModule.MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                            Exit Sub
                        End If
                    Else
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add034"), KBModule.MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                        Exit Sub
                    End If
                    ' This test looks for the name followed by a comma, so a name that is a prefix
                    ' of another does not match. For example, the edit list "F_IMG1,F_IMG2,"
                    ' accepts F_IMG2 but refuses F_IMG.
                    If IsWF Then
                        Dim sf As String = GetTaskFieldList("Edit")
                        If InStr(sf, "全部,") = 0 Then
                            If InStr(sf, sr & ",") = 0 Then
                                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add035"), KBModule.MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                Exit Sub
                            End If
                        End If
                    End If
                    ' The checks passed and the field's cell is selected: the picture goes in as with B_Pic.
                    InsertPic(sr)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' After each recalculation in VerID 3, every queued entry whose GmaBH code starts with "EWM_"
    ''' is rendered by KBGRCode as a PNG from its GmaVA value. The picture, named after the code,
    ''' replaces any earlier picture of that name and is placed locked and free-floating over the
    ''' merge area of the entry's GmaGZ range.
    ''' </summary>
    Private Sub ExcelView_Calculate(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.CalculateEventArgs) Handles ExcelView.Calculate
        If VerID = 3 Then
            ' KBGRCode is reset to "KB" at the start of each pass, and each entry sets its own
            ' text before saving.
            KBGRCode.Text = "KB"
            For i As Integer = 1 To KBModule.GmaBH.Count
                If Left(GmaBH(i), 4) = "EWM_" Then
                    KBGRCode.Text = KBModule.GmaVA(i)
                    Dim Rn As IRange = KBModule.GmaGZ(i)
                    Dim ms As New MemoryStream
                    KBGRCode.Save(ms, C1.WPF.BarCode.ImageFormat.PNG)
                    Dim bytes As Byte() = KBModule.StreamToBytes(ms)
                    ExcelView.GetLock()
                    If Not Rn.Worksheet.Shapes(KBModule.GmaBH(i).ToString) Is Nothing Then Rn.Worksheet.Shapes(KBModule.GmaBH(i).ToString).Delete()
                    ' The picture is inset 1.5 points from the top-left corner and is 2 points
                    ' narrower and shorter. For example, a 100 by 20 point merge area starting 50
                    ' points from the left gives left 51.5, width 98 and height 18.
                    Dim Left As Double = Rn.Worksheet.WindowInfo.ColumnToPoints(Rn.MergeArea.Column) + 1.5
                    Dim top As Double = Rn.Worksheet.WindowInfo.RowToPoints(Rn.MergeArea.Row) + 1.5
                    Dim width As Double = Rn.MergeArea.Width - 2
                    Dim height As Double = Rn.MergeArea.Height - 2
                    Dim Shape As SpreadsheetGear.Shapes.IShape
                    Shape = Rn.Worksheet.Shapes.AddPicture(bytes, Left, top, width, height)
                    Shape.Name = KBModule.GmaBH(i).ToString
                    Shape.Locked = True
                    Shape.Placement = SpreadsheetGear.Shapes.Placement.FreeFloating
                    ExcelView.ReleaseLock()
                End If
            Next
            ' The three queues are parallel and indexed together from 1. Clearing all three keeps
            ' them aligned, and each entry is drawn once, on the first recalculation after it is
            ' queued.
            KBModule.GmaBH.Clear()
            KBModule.GmaVA.Clear()
            KBModule.GmaGZ.Clear()
            System.GC.Collect()
        End If

    End Sub

    Private Sub VBASelectionShow(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Controls.RangeSelectionChangedEventArgs, ByVal AFM As Boolean)
    End Sub


End Class
