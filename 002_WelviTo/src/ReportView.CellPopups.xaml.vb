Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls
Imports System.Data.Wpf.Sqlite
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports C1.WPF
Partial Public Class ReportView
    Inherits UserControl
    Private Sub SetClip()
        Dim SelectR As IRange = ExcelView.RangeSelection
        Dim DR As IEnumerable(Of DataRow) = From Row As DataRow In (Ds.Tables("SYS_TABLEFIELD").Rows) Where Row("ISCLIP") = False
        For R As Integer = 1 To DR.Count
            FN = DR(R - 1)("FIELDNAME").ToString()
            If ExcelView.ActiveWorkbook.Names(FN) IsNot Nothing AndAlso Range(FN) IsNot Nothing AndAlso Range(FN).Intersect(SelectR) IsNot Nothing Then
                ExcelView.AllowEditCommands = False
                ExcelCopyItem.IsEnabled = False
                ExcelPasteItem.IsEnabled = False
                ExcelPasteValue.IsEnabled = False
            End If
        Next
    End Sub
    Private Sub DateTimeShow()
        Dim OffsetX, OffsetY, X, Y As Double, IsDateTime As Boolean
        Dim SelectR As IRange = ExcelView.RangeSelection
        ExcelView.RangeToLocation(SelectR.Row, SelectR.Column, X, Y)
        If Ds IsNot Nothing Then
            Try
                ExcelView.GetLock()
                Dim DR As IEnumerable(Of DataRow) = From Row As DataRow In (Ds.Tables("SYS_TABLEFIELD").Rows) Where Row("DATATYPE") = "日期型" AndAlso Row("ISEDIT") AndAlso Row("ISVIEWDATE")
                For DT As Integer = 1 To DR.Count
                    FN = DR(DT - 1)("FIELDNAME").ToString()
                    IsDateTime = DR(DT - 1)("ISVIEWTIME")
                    If ExcelView.ActiveWorkbook.Names(FN) IsNot Nothing AndAlso Range(FN) IsNot Nothing AndAlso Range(FN).Intersect(SelectR) IsNot Nothing Then
                        ExcelView.GetLock()
                        If SelectR.Cells(0, 0).Value IsNot Nothing Then
                            If IsNumeric(ExcelView.RangeSelection.Cells(0, 0).Value) Then
                                DateTimePicker.DateTime = New Nullable(Of Date)(ExcelView.ActiveWorkbook.NumberToDateTime(SelectR.Cells(0, 0).Value))
                            Else
                                DateTimePicker.DateTime = Now().Date
                            End If
                        Else
                            DateTimePicker.DateTime = Now
                        End If
                        ExcelView.ReleaseLock()
                        If IsDateTime Then
                            DateTimePicker.EditMode = C1.WPF.DateTimeEditors.C1DateTimePickerEditMode.DateTime
                            DateTimePicker.Width = 185
                        Else
                            DateTimePicker.EditMode = C1.WPF.DateTimeEditors.C1DateTimePickerEditMode.Date
                            DateTimePicker.Width = 110
                        End If
                        OffsetX = X
                        OffsetY = Y
                        If W IsNot Nothing AndAlso OffsetX + DateTimePicker.Width > W.Width Then
                            OffsetX = OffsetX - 80
                        End If
                        If OffsetY + DatePanel.Height > Me.ActualHeight Then
                            OffsetY = Me.ActualHeight - DatePanel.Height
                        End If
                        If IsDateTime Then
                            If OffsetX + 185 + 45 > Me.ActualWidth Then
                                OffsetX = Me.ActualWidth - 185 - 45 - 5
                            End If
                        Else
                            If OffsetX + 110 + 40 > Me.ActualWidth Then
                                OffsetX = Me.ActualWidth - 110 - 40 - 10
                            End If
                        End If
                        ExcelView.EndEdit()
                        DatePanel.Margin = New Thickness(OffsetX, OffsetY, 0, 0)
                        DatePanel.Visibility = Visibility.Visible
                        Exit For
                    End If
                Next
                ExcelView.ReleaseLock()
            Catch ex As Exception
                If ExcelView.ActiveWorkbookSet.HasLock = True Then
                    ExcelView.ReleaseLock()
                End If
                C1MessageBox.Show(ex.Message, MsgT3)
            End Try
        End If
    End Sub
    Private Sub HyperLinkShow()
        Dim FormulaValue As String = ""
        Dim StartIndex, EndIndex, HYCount As Integer
        ExcelView.GetLock()
        FormulaValue = ExcelView.RangeSelection.Formula
        ExcelView.ReleaseLock()
        If InStr(FormulaValue.ToUpper, "=HYPERLINK") > 0 AndAlso InStr(FormulaValue.ToUpper, """HTTP") > 0 Then
            StartIndex = InStr(FormulaValue.ToUpper, "=HYPERLINK(") + 11
            EndIndex = InStr(StartIndex, FormulaValue.ToUpper, ",""")
            If EndIndex > StartIndex Then
            Dim HttpAddress As String = Mid(FormulaValue, StartIndex, EndIndex - StartIndex)
            ExcelView.GetLock()
            HttpAddress = ExcelView.ActiveWorksheet.EvaluateValue(HttpAddress).ToString
            ExcelView.ReleaseLock()
            If HttpAddress <> "" Then
                Dim HttpUri As Uri = Nothing
                If Uri.TryCreate(HttpAddress, UriKind.Absolute, HttpUri) AndAlso (HttpUri.Scheme = Uri.UriSchemeHttp OrElse HttpUri.Scheme = Uri.UriSchemeHttps) Then
                    Process.Start(HttpUri.AbsoluteUri)
                End If
            End If
            End If
        End If
        ExcelView.GetLock()
        HYCount = ExcelView.RangeSelection.Hyperlinks.Count
        ExcelView.ReleaseLock()
        If HYCount > 0 Then
            ExcelView.EndEdit()
            If Ds.Tables("SYS_HYPERLINK").Rows.Count > 0 Then
                For R As Integer = 1 To Ds.Tables("SYS_HYPERLINK").Rows.Count
                    ExcelView.GetLock()
                    Dim HYRange As IRange = Range(CStr(Ds.Tables("SYS_HYPERLINK").Rows(R - 1)("FIELDNAME"))).Intersect(ExcelView.RangeSelection)
                    ExcelView.ReleaseLock()
                    If HYRange IsNot Nothing Then
                        Dim HYCS() As String = Split(Ds.Tables("SYS_HYPERLINK").Rows(R - 1)("HYPERLINK").ToString(), "|")
                        Dim CS() As String = {""}
                        Dim CS4() As String = {""}
                        For CR As Integer = 0 To HYCS.Length - 1
                            CS = Split(HYCS(CR), ",")
                            If CS.Length >= 5 Then
                                ExcelView.GetLock()
                                Dim TextToDisplay As String = ExcelView.RangeSelection.Hyperlinks(0).TextToDisplay
                                ExcelView.ReleaseLock()
                                If HYCS.Length = 1 Then
                                    CS4 = CS
                                Else
                                    If TextToDisplay.IndexOf(CS(4)) = -1 Then
                                        Continue For
                                    Else
                                        CS4 = CS
                                        Exit For
                                    End If
                                End If
                            Else
                                CS4 = CS
                                Exit For
                            End If
                        Next
                        If CS4.Length < 4 Then
                            Exit Sub
                        ElseIf CS4(3) = "1" Then
                            Dim vRID As String
                            ExcelView.GetLock()
                            vRID = ExcelView.RangeSelection.Hyperlinks(0).ScreenTip
                            ExcelView.ReleaseLock()
                            If vRID = "" Then
                                Exit Sub
                            Else
                                ClearCmdB()
                                If VerID = 3 Then
                                    SQL = "SELECT PID FROM SYS_PURVIEW WHERE (UUID='" + Replace(KBModule.UUID, "'", "''") + "' OR UUID IN (SELECT UGID FROM SYS_USERS_LINK WHERE UUID='" + Replace(KBModule.UUID, "'", "''") + "')) AND REPORTADD='1' AND RID='" & Replace(vRID, "'", "''") + "'"
                                Else
                                    SQL = "SELECT PID FROM SYS_PURVIEW WHERE UUID='" + Replace(KBModule.UUID, "'", "''") + "' AND REPORTADD='1' AND RID='" & Replace(vRID, "'", "''") + "'"
                                End If
                                CmdB.CommandText = SQL
                                CmdB.ExecuteType = DbExecuteType.Reader
                                CmdB.CommandType = DbCommandType.Text
                                Dim DCER As DbCommandExecuteResult = CmdB.Execute()
                                If DCER.ErrMsg = "" Then
                                    If DCER.ReaderResult.Rows.Count > 0 Then
                                        Dim MTB As New C1Window
                                        Dim MDI As New ReportView
                                        MTB.Style = Application.Current.Resources("C1WindowStyle")
                                        MDI.TYPE = "1"
                                        MDI.RID = vRID
                                        MDI.ID = ""
                                        MDI.JM = "1"
                                        MDI.W = MTB
                                        Dim CS2 As String() = GetWindowWH(vRID)
                                        MTB.Width = CS2(0)
                                        MTB.Height = CS2(1)
                                        MTB.CenterOnScreen()
                                        MTB.Header = CStr(Application.Current.Resources("C_Report033")) + "-" + CS2(3)
                                        MTB.Content = MDI
                                        AddHandler MTB.WindowStateChanged, AddressOf WindowStateChanged
                                        AddHandler MTB.Closed, AddressOf MTBClosed
                                        MTB.Show()
                                    Else
                                        C1MessageBox.Show(CStr(Application.Current.Resources("C_Add025")), MsgT2, C1MessageBoxIcon.Information)
                                    End If
                                Else
                                    C1MessageBox.Show(DCER.ErrMsg, MsgT3 + "E2023")
                                    Exit Sub
                                End If
                                DCER.ReaderResult = Nothing
                                DCER = Nothing
                                GC.Collect()
                                Exit Sub
                            End If
                        Else
                            ClearCmdB()
                            ExcelView.GetLock()
                            CmdB.CommandText = "SELECT ID FROM " + CS4(1).ToString + " WHERE " + CS4(2).ToString + "='" + Replace(ExcelView.RangeSelection.Hyperlinks(0).TextToDisplay, "'", "''") + "'"
                            CmdB.ExecuteType = DbExecuteType.Reader
                            CmdB.CommandType = DbCommandType.Text
                            ExcelView.ReleaseLock()
                            Dim DCER As DbCommandExecuteResult = CmdB.Execute()
                            If DCER.ErrMsg = "" Then
                                If DCER.ReaderResult.Rows.Count > 0 Then
                                    Dim vID As String = DCER.ReaderResult.Rows(0)("ID").ToString
                                    If CS4(3) = 2 Then
                                        OpenHyperLink(CS4, vID)
                                    Else
                                        OpenHyperLink(CS4, vID)
                                    End If
                                Else
                                    If IsHYNotMsg Then
                                        Exit Sub
                                    End If
                                    C1MessageBox.Show(CStr(Application.Current.Resources("C_Report147")), MsgT2, C1MessageBoxIcon.Information)
                                    Exit Sub
                                End If
                            Else
                                C1MessageBox.Show(DCER.ErrMsg, MsgT3 + "E2023")
                                Exit Sub
                            End If
                            DCER.ReaderResult = Nothing
                            DCER = Nothing
                            GC.Collect()
                            Exit Sub
                        End If
                    End If
                Next
            End If
        End If
        If ExcelView.RangeSelection.Hyperlinks.Count > 0 Then
            ExcelView.GetLock()
            Dim FilePath As String = Directory.GetCurrentDirectory + "\ClientBin\"
            Dim RID As String = ExcelView.RangeSelection.Hyperlinks(0).ScreenTip
            Dim UUID As String = ExcelView.RangeSelection.Hyperlinks(0).TextToDisplay
            ExcelView.ReleaseLock()
            Try
                Process.Start(FilePath + RID)
            Catch ex As Exception
                C1MessageBox.Show("打开附件失败，可能文件不存在或者其他错误！", MsgT3)
            End Try
        End If
    End Sub
    Private Sub OpenHyperLink(ByVal CS() As String, ByVal MDID As String)
        Dim MTB As New C1Window
        Dim MDI As New ReportView
        MTB.Style = Application.Current.Resources("C1WindowStyle")
        MDI.TYPE = CS(3)
        MDI.RID = CS(0)
        MDI.ID = MDID
        MDI.JM = "1"
        MDI.W = MTB
        MTB.CenterOnScreen()
        Dim CS2() As String = GetWindowWH(CS(0))
        MTB.Width = CS2(0)
        MTB.Height = CS2(1)
        If CS(3) = "3" Then
            MTB.Header = CStr(Application.Current.Resources("C_Report060")) + "-" + CS2(3)
        ElseIf CS(3) = "2" Then
            MTB.Header = CStr(Application.Current.Resources("C_Report044")) + "-" + CS2(3)
        End If
        MTB.Content = MDI
        AddHandler MTB.WindowStateChanged, AddressOf WindowStateChanged
        AddHandler MTB.Closed, AddressOf MTBClosed
        MTB.Show()
    End Sub
    Private Sub DateEnter_Click(sender As Object, e As RoutedEventArgs) Handles DateEnter.Click
        Try
            If IsDate(DateTimePicker.DateTime) = False Then
                C1MessageBox.Show("日期格式不正确！", MsgT2, C1MessageBoxIcon.Information)
                Exit Sub
            End If
            ExcelView.GetLock()
            Dim vNF As String = ExcelView.RangeSelection.NumberFormat
            If DateTimePicker.EditMode = C1.WPF.DateTimeEditors.C1DateTimePickerEditMode.Date Then
                ExcelView.RangeSelection.Cells(0, 0).Value = DateTimePicker.DateTime.Value.Date
            Else
                ExcelView.RangeSelection.Cells(0, 0).Value = DateTimePicker.DateTime.Value
            End If
            ExcelView.RangeSelection.NumberFormat = vNF
            ExcelView.ReleaseLock()
            DatePanel.Margin = New Thickness(5000, 5000, 0, 0)
            ExcelView.Focus()
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then
                ExcelView.ReleaseLock()
            End If
            C1MessageBox.Show(ex.Message, MsgT3)
        End Try
    End Sub
    Private Sub ComboEnter_Click(sender As Object, e As RoutedEventArgs) Handles ComboEnter.Click
        Dim CV As String = ""
        Try
            ProtectExcel(False, Workbook)
            ExcelView.GetLock()
            Dim vNF As String = ExcelView.RangeSelection.NumberFormat
            If T_Input.IsEnabled Then
                CV = T_Input.Text
            Else
                For Each Item In ComboSelect.SelectedItems
                    CV = CV + Item + ","
                Next
                If CV.Length > 0 Then
                    CV = Mid(CV, 1, CV.Length - 1)
                End If
            End If
            If (T_Input.IsEnabled = False AndAlso ComboSelect.SelectedIndex >= 0) OrElse T_Input.IsEnabled Then
                ExcelView.RangeSelection.Cells(0, 0).Value = CV
                ExcelView.RangeSelection.NumberFormat = vNF
                If ComboClose.Tag <> "" AndAlso ComboSelect.Tag IsNot Nothing AndAlso ComboSelect.SelectedIndex > -1 Then
                    Dim LinkList As List(Of Object) = ComboSelect.Tag
                    Dim SelectCol As String = ComboClose.Tag
                    Dim LinkIsOffset As Boolean = T_Input.Tag
                    If Range(SelectCol) IsNot Nothing And ComboSelect.SelectionMode = Controls.SelectionMode.Single Then
                        Dim CR As Integer
                        If LinkIsOffset Then
                            CR = ExcelView.RangeSelection.Row - Range(SelectCol).Row
                        End If
                        Range(SelectCol).Cells(CR, 0).Value = LinkList(ComboSelect.SelectedIndex)
                    End If
                End If
            End If
            ExcelView.ReleaseLock()
            If IsProtect Then
                ProtectExcel(True, Workbook)
            End If
            ComboPanel.Margin = New Thickness(0, 0, 0, 0)
            ComboPanel.Visibility = Visibility.Collapsed
            If ComboSelect.Items.Count > 0 Then
                ComboSelect.ScrollIntoView(ComboSelect.Items(0))
            End If
            ExcelView.Focus()
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then
                ExcelView.ReleaseLock()
            End If
            If IsProtect Then
                ProtectExcel(True, Workbook)
            End If
            C1MessageBox.Show(ex.Message, MsgT3)
        End Try
    End Sub
    Private Sub ComboClose_Click(sender As Object, e As RoutedEventArgs) Handles ComboClose.Click
        ComboPanel.Visibility = Visibility.Collapsed
        ComboPanel.Margin = New Thickness(0, 0, 0, 0)
        If ComboSelect.Items.Count > 0 Then
            ComboSelect.ScrollIntoView(ComboSelect.Items(0))
        End If
        ExcelView.Focus()
    End Sub
    Private Sub ComboSelect_SelectionChanged(sender As Object, e As EventArgs) Handles ComboSelect.SelectionChanged
        If T_Input.IsEnabled = True Then
            Dim CV As String = ""
            For Each Item In ComboSelect.SelectedItems
                CV = CV + Item + ","
            Next
            If CV.Length > 0 Then
                CV = Mid(CV, 1, CV.Length - 1)
            End If
            T_Input.Text = CV
        End If
    End Sub
    Private Sub ComboSelect_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboSelect.KeyDown
        If e.Key = Key.Enter Then
            If ComboSelect.Items.Count > 0 Then
                e.Handled = True
                ComboEnter_Click(ComboEnter, New RoutedEventArgs)
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            ComboClose_Click(ComboClose, New RoutedEventArgs)
        ElseIf e.Key = Key.Tab Then
            e.Handled = True
            T_Find.Focus()
        End If
    End Sub
    Private Sub T_Find_KeyDown(sender As Object, e As KeyEventArgs) Handles T_Find.KeyDown
        If e.Key = Key.Enter Then
            If ComboSelect.Items.Count > 0 Then
                ComboSelect.SelectedIndex = 0
                e.Handled = True
                ComboEnter_Click(ComboEnter, New RoutedEventArgs)
            End If
        Else
            If e.Key = Key.Up Or e.Key = Key.Down Then
                ComboSelect.Focus()
            ElseIf e.Key = Key.Escape Then
                e.Handled = True
                ComboClose_Click(ComboClose, New RoutedEventArgs)
            ElseIf e.Key = Key.Tab Then
                e.Handled = True
                If T_Input.IsEnabled = True Then
                    T_Input.Focus()
                Else
                    ComboSelect.Focus()
                End If
            End If
        End If
    End Sub
    Private Sub T_Input_KeyDown(sender As Object, e As KeyEventArgs) Handles T_Input.KeyDown
        If e.Key = Key.Enter Then
            e.Handled = True
            ComboEnter_Click(ComboEnter, New RoutedEventArgs)
        ElseIf e.Key = Key.Tab Then
            e.Handled = True
            ComboSelect.Focus()
        End If
    End Sub
    Private Sub T_Find_TextChanged(sender As Object, e As TextChangedEventArgs) Handles T_Find.TextChanged
        If T_Find.Tag Is Nothing Then
            T_Find.Tag = ComboSelect.ItemsSource
            T_Input.Tag = ComboSelect.Tag
        End If
        If T_Find.Text = "" Then
            ComboSelect.ItemsSource = T_Find.Tag
            ComboSelect.Tag = T_Input.Tag
        Else
            Dim LinkList As List(Of Object) = T_Find.Tag
            If ComboClose.Tag = "" Then
                Dim Fa As IEnumerable(Of Object)
                If VerID = 3 Then
                    Fa = Nothing
                Else
                    Fa = From Row In (LinkList) Where InStr(Row.ToString().ToLower, T_Find.Text.ToLower) > 0
                End If
                ComboSelect.ItemsSource = Fa
            Else
                MultDataWhere(LinkList, T_Input.Tag)
            End If
        End If
    End Sub
End Class
