' Opens a pop-up editor for the selected spreadsheet cell in a report view: either a modal list
' window for a configured fill field, or an inline dropdown panel with a search box for
' multi-choice cells. It also filters the dropdown items and sets the toolbar buttons from
' permission rows. ListViewShow first walks the formula-list rows and opens at most one ReportList
' window, whose Add button and Closed event lead back to ListWindowAdd and ListWindowClose; only
' if no window opens does it scan the MultCombo collections for a dropdown. Workbook reads are
' wrapped in ExcelView.GetLock and ReleaseLock, and the normal paths release the lock before
' returning or moving to the next entry. Shared state includes listChild and listID for a reusable
' list and the Events flag, which is set while a list window is open.
Imports System.Windows
Imports System.Windows.Controls
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls
Imports C1.WPF
Imports System.Data.Wpf.Sqlite
Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

#Region "WPF控件共用函数"
    ''' <summary>
    ''' Keeps each pair of D1 and D2 items whose D1 text contains the search box text, ignoring
    ''' case, then shows the kept D1 items as the dropdown choices and puts the matching D2 items in
    ''' its Tag. InStr returns 1 for an empty search text, so an empty box keeps every item. D2 must
    ''' be at least as long as D1; a shorter D2 raises an index error that ends in the E2103 message
    ''' box.
    ''' </summary>
    Private Sub MultDataWhere(ByVal D1 As List(Of Object), ByVal D2 As List(Of Object))
        Try
            Dim M1, M2 As New List(Of Object)
            For X As Integer = 1 To D1.Count
                Dim G1 As Object = D1(X - 1)
                Dim G2 As Object = D2(X - 1)
                ' When VerID is 3 nothing is added, so the dropdown gets empty lists.
                If KBModule.VerID <> 3 Then
                    If InStr(G1.ToString.ToLower, T_Find.Text.ToLower) > 0 Then M1.Add(G1) : M2.Add(G2)
                End If
            Next
            ComboSelect.ItemsSource = M1
            ComboSelect.Tag = M2
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, KBModule.MsgT3 & "E2103", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
#End Region
#Region "列表单元"
    ''' <summary>
    ''' Decides which pop-up the current selection gets. The method returns after showing the first
    ''' window or panel it finds, so at most one opens per call.
    ''' </summary>
    Private Sub ListViewShow()
        Dim IS1, FD1 As String
        Dim IS2, IS3 As Boolean
        Dim FD As IRange
        If Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows.Count > 0 Then
            For H = 1 To Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows.Count
                Dim FID As String = Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("FID")
                ' Per-row state is reset so that a blocked flag or list-reuse flag from an earlier
                ' row cannot carry over.
                FD1 = ""
                IS2 = False
                IS3 = False
                ListYN = False
                If IsWF = True Then
                    FD1 = GetTaskFieldList("Edit")
                End If
                ' Add mode (TYPE 1) handles only rows flagged EXECADD; the edit-mode block below
                ' repeats these steps for TYPE 2 and EXECEDIT.
                If [TYPE] = 1 And Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("EXECADD") = 1 Then '单据操作
                    ' FILLFIELD holds a bracketed field name; for example, "[Qty]" becomes "Qty",
                    ' which is both the workbook name and the SYS_TABLEFIELD NAME looked up next.
                    IS1 = Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("FILLFIELD").ToString
                    IS1 = Replace(IS1, "[", "")
                    IS1 = Replace(IS1, "]", "")
                    Dim RS = From r In Ds.Tables("SYS_TABLEFIELD").Rows Where r("NAME") = IS1
                    If RS.Count > 0 Then
                        ' A field whose TABLETYPE is not 1 sets IS2, which the list receives as
                        ' IWD.
                        If RS(0)("TABLETYPE") <> 1 Then
                            IS2 = True
                        End If
                    End If
                    If IsWF = True Then '校验流程内设置的权限
                        ' With a workflow active, a field is blocked (IS3) unless the
                        ' editable-field list contains "name," or "全部,"; for example, the list
                        ' "Qty,Price," allows Qty but blocks Amount.
                        If InStr(FD1, IS1 & ",") = 0 And InStr(FD1, "全部,") = 0 Then
                            IS3 = True
                        End If
                    End If
                    ' The lock is held only while workbook names and the selection are read, and
                    ' it is released on both branches before any window is built.
                    ExcelView.GetLock()
                    If ExcelView.ActiveWorkbook.Names(IS1) IsNot Nothing AndAlso Range(IS1) IsNot Nothing Then
                        ' Only the top-left cell of the selection is tested, so a selection that
                        ' starts outside the named range opens nothing even if it overlaps the
                        ' range.
                        FD = ExcelView.RangeSelection.Cells(0, 0).Intersect(Range(IS1))
                        ExcelView.ReleaseLock()
                        If FD Is Nothing = False And IS3 = False Then
                            Dim W1 As New C1Window
                            Dim XS As New ReportList
                            ' LISTWC is a setting separated by "|": part 0 is "width*height", part
                            ' 1 a Boolean for maximize and resize, part 7 turns on list reuse and
                            ' part 8 hides the Add button. For example, "900*600|False" gives a
                            ' fixed 900 by 600 window. A non-empty value needs at least the first
                            ' two parts, and an empty value or VerID 1 gives the 715 by 440
                            ' default.
                            If KBModule.VerID = 1 OrElse Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("LISTWC") = "" Then
                                W1.Width = 715 : W1.Height = 440
                            Else
                                Dim C As String() = Split(Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("LISTWC"), "|")
                                Dim D As String() = Split(C(0), "*")
                                W1.Width = D(0)
                                W1.Height = D(1)
                                W1.ShowMaximizeButton = C(1)
                                W1.IsResizable = C(1)
                                If C.Length >= 8 Then
                                    ListYN = C(7)
                                End If
                                If C.Length >= 9 AndAlso C(8) Then
                                    XS.Add.Visibility = Visibility.Collapsed
                                End If
                            End If
                            ' With reuse on, the first opening for a FID caches the new list in
                            ' listChild and wires its Add button once. A later opening for the
                            ' same FID reuses the cached list and reloads its data without wiring
                            ' the handler again, because a second AddHandler would make one click
                            ' run ListWindowAdd twice.
                            If ListYN AndAlso listID <> FID Then
                                listChild = XS
                                listID = FID
                                AddHandler XS.Add.Click, AddressOf ListWindowAdd
                            ElseIf ListYN AndAlso listChild IsNot Nothing AndAlso listID = FID Then
                                XS = listChild
                                XS.LoadListData()
                            Else
                                AddHandler XS.Add.Click, AddressOf ListWindowAdd
                            End If
                            ' Events stays True while the list window is open and is cleared in
                            ' ListWindowClose.
                            Events = True
                            XS.FID = FID
                            XS.IWD = IS2
                            XS.AUID = AUID
                            XS.IsWF = IsWF
                            XS.WFEF = WFEF
                            XS.MaList = MaList
                            XS.Mblist = MbList
                            XS.ImgList = ImgList
                            XS.EW = ExcelView
                            XS.DT = Ds.Tables("SYS_TABLEFIELD")
                            XS.DJ = Ds.Tables("SYSOBJECTS")
                            XS.DI = Ds.Tables("SYS_IMAGE")
                            XS.W = W1
                            XS.RP = Me
                            XS.LayoutRoot.Margin = New Thickness(0)
                            XS.IsProtect = IsProtect
                            ' Content is cleared again in ListWindowClose; a WPF element can have
                            ' only one parent, so a cached list can go into a new window only
                            ' after the old window releases it.
                            W1.Content = XS
                            W1.CenterOnScreen()
                            W1.ShowMinimizeButton = False
                            '设置标题
                            W1.Header = CStr(Application.Current.Resources("C_List007"))
                            '添加窗口风格
                            W1.Style = Application.Current.Resources("C1WindowStyle")
                            W1.ShowModal()
                            W1.UpdateLayout()
                            ' Closed is hooked after ShowModal, and ListWindowClose runs when the
                            ' window closes.
                            AddHandler W1.Closed, AddressOf ListWindowClose
                            ExcelView.EndEdit()
                            Exit Sub
                        End If
                    Else
                        ExcelView.ReleaseLock()
                    End If
                End If
                ' Edit mode (TYPE 2) handles rows flagged EXECEDIT with the same steps as add
                ' mode.
                If [TYPE] = 2 And Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("EXECEDIT") = 1 Then
                    IS1 = Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("FILLFIELD").ToString
                    IS1 = Replace(IS1, "[", "")
                    IS1 = Replace(IS1, "]", "")
                    Dim RS = From r In Ds.Tables("SYS_TABLEFIELD").Rows Where r("NAME") = IS1
                    If RS.Count > 0 Then
                        If RS(0)("TABLETYPE") <> 1 Then
                            IS2 = True
                        End If
                    End If
                    If IsWF = True Then '校验流程内设置的权限
                        If InStr(FD1, IS1 & ",") = 0 And InStr(FD1, "全部,") = 0 Then
                            IS3 = True
                        End If
                    End If
                    ExcelView.GetLock()
                    If ExcelView.ActiveWorkbook.Names(IS1) IsNot Nothing AndAlso Range(IS1) IsNot Nothing Then
                        FD = ExcelView.RangeSelection.Cells(0, 0).Intersect(Range(IS1))
                        ExcelView.ReleaseLock()
                        If FD Is Nothing = False And IS3 = False Then
                            Dim W1 As New C1Window
                            Dim XS As New ReportList
                            ' Unlike add mode, VerID 1 does not force the default size here.
                            If Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("LISTWC") = "" Then
                                W1.Width = 715 : W1.Height = 440
                            Else
                                Dim C As String() = Split(Ds.Tables("SYS_VIEW_FORMULA_LIST").Rows(H - 1)("LISTWC"), "|")
                                Dim D As String() = Split(C(0), "*")
                                W1.Width = D(0)
                                W1.Height = D(1)
                                W1.ShowMaximizeButton = C(1)
                                W1.IsResizable = C(1)
                                If C.Length >= 8 Then
                                    ListYN = C(7)
                                End If
                                If C.Length >= 9 AndAlso C(8) Then
                                    XS.Add.Visibility = Visibility.Collapsed
                                End If
                            End If
                            If ListYN AndAlso listID <> FID Then
                                listChild = XS
                                listID = FID
                                AddHandler XS.Add.Click, AddressOf ListWindowAdd
                            ElseIf ListYN AndAlso listChild IsNot Nothing AndAlso listID = FID Then
                                XS = listChild
                                XS.LoadListData()
                            Else
                                AddHandler XS.Add.Click, AddressOf ListWindowAdd
                            End If
                            Events = True
                            XS.FID = FID
                            XS.IWD = IS2
                            XS.AUID = AUID
                            XS.IsWF = IsWF
                            XS.WFEF = WFEF
                            XS.MaList = MaList
                            XS.Mblist = MbList
                            XS.ImgList = ImgList
                            XS.EW = ExcelView
                            XS.DT = Ds.Tables("SYS_TABLEFIELD")
                            XS.DJ = Ds.Tables("SYSOBJECTS")
                            XS.DI = Ds.Tables("SYS_IMAGE")
                            XS.W = W1
                            XS.RP = Me
                            XS.LayoutRoot.Margin = New Thickness(0)
                            XS.IsProtect = IsProtect
                            W1.Content = XS
                            W1.CenterOnScreen()
                            W1.ShowMinimizeButton = False
                            '设置标题
                            W1.Header = CStr(Application.Current.Resources("C_List007"))
                            '添加窗口风格
                            W1.Style = Application.Current.Resources("C1WindowStyle")
                            W1.ShowModal()
                            W1.UpdateLayout()
                            AddHandler W1.Closed, AddressOf ListWindowClose
                            ExcelView.EndEdit()
                            Exit Sub
                        End If
                    Else
                        ExcelView.ReleaseLock()
                    End If
                End If
            Next
        End If
        ' Reached only when no list window opened; the method now looks for a dropdown whose named
        ' range covers the selection.
        Dim RG As IRange = ExcelView.RangeSelection
        If MultCombo Is Nothing = False Then
            For X As Integer = 1 To MultCombo.Count
                Dim QT, ID As String
                QT = ""
                IS1 = ""
                ID = ""
                ' An entry without "|" applies to the whole named range, while "name|row" applies
                ' only when the selection is on that row. In both cases MultComboID(X) is the key
                ' into MultComboSL, which gives QT, the key of a linked value list.
                If InStr(MultCombo(X), "|") = 0 Then
                    IS1 = MultCombo(X)
                    ID = MultComboID(X) 'ID索引+行号
                    If MultComboSL.Contains(ID) Then QT = MultComboSL(ID) '对应的缺陷的ID索引+选区
                    IS3 = True
                Else
                    Dim IS5 As String() = Split(MultCombo(X), "|") '列表名称|行号
                    IS1 = IS5(0)
                    ID = MultComboID(X) 'ID索引+行号
                    If MultComboSL.Contains(ID) Then QT = MultComboSL(ID) '对应的缺陷的ID索引+选区
                    If RG.Row = IS5(1) Then
                        IS3 = True
                    Else
                        IS3 = False
                    End If
                End If
                ExcelView.GetLock()
                ' "SL" entries never open the panel. The final And does not short-circuit, but the
                ' earlier AndAlso already keeps Range(IS1) from being read when the name is
                ' missing.
                If MultComboType(X) <> "SL" AndAlso ExcelView.ActiveWorkbook.Names(IS1) IsNot Nothing AndAlso Range(IS1).Intersect(RG) IsNot Nothing And IS3 Then
                    ' Clears the previous choices and search text before the panel is filled
                    ' again.
                    ComboSelect.ItemsSource = Nothing
                    T_Find.Tag = Nothing
                    T_Find.Text = ""
                    FD1 = ""
                    Dim IS4 As Boolean = False
                    If IsWF = True Then
                        FD1 = GetTaskFieldList("Edit")
                    End If
                    If IsWF = True Then '校验流程内设置的权限
                        If InStr(FD1, IS1 & ",") = 0 And InStr(FD1, "全部,") = 0 Then
                            IS4 = True
                        End If
                    End If
                    If IS4 = False Then
                        Dim L1, T1, H0, W0, H1, W1, H2 As Double
                        ' Anchors the panel to the cell just below the selection; RangeToLocation
                        ' returns that cell's left and top in L1 and T1, and 3 is added to the top
                        ' for a small gap.
                        ExcelView.RangeToLocation(ExcelView.RangeSelection.Offset(1, 0).Row, ExcelView.RangeSelection.Column, L1, T1)
                        W0 = L1
                        H0 = T1 + 3
                        If RG.Cells(0, 0).Value IsNot Nothing Then
                            T_Input.Text = RG.Cells(0, 0).Value.ToString
                        Else
                            T_Input.Text = ""
                        End If
                        ' The text box follows the cell's AllowEdit, so a locked cell shows only
                        ' the list.
                        T_Input.IsEnabled = RG.AllowEdit
                        If RG.AllowEdit = False Then
                            T_Input.Visibility = Visibility.Collapsed
                        Else
                            T_Input.Visibility = Visibility.Visible
                        End If
                        ComboSelect.ItemsSource = Nothing
                        ' A row-specific entry keyed "name|row" takes priority over the positional
                        ' entry X. Either one supplies the items and the Tag for T_Input, and the
                        ' linked list found by QT goes into ComboSelect.Tag.
                        If MultCombo.Contains(IS1 & "|" & RG.Row.ToString) Then
                            ComboSelect.ItemsSource = MultComboValue(IS1 & "|" & RG.Row.ToString)
                            T_Input.Tag = MultComboMM(IS1 & "|" & RG.Row.ToString)
                            ComboClose.Tag = QT
                            If MultComboValue.Contains(QT) Then
                                ComboSelect.Tag = MultComboValue(QT)
                            End If
                        Else
                            ComboSelect.ItemsSource = MultComboValue(X)
                            T_Input.Tag = MultComboMM(X)
                            ComboClose.Tag = QT
                            If MultComboValue.Contains(QT) Then
                                ComboSelect.Tag = MultComboValue(QT)
                            End If
                        End If
                        ' SS sets single selection and MS multiple selection; any other type keeps
                        ' the previous mode.
                        If MultComboType(X) = "SS" Then
                            ComboSelect.SelectionMode = System.Windows.Controls.SelectionMode.Single
                        ElseIf MultComboType(X) = "MS" Then
                            ComboSelect.SelectionMode = System.Windows.Controls.SelectionMode.Multiple
                        End If
                        If KBModule.VerID = 3 Then
                            T_Find.Watermark = "模糊查找(可输入拼音码)"
                        End If
                        ComboPanel.Visibility = System.Windows.Visibility.Visible
                        Dim CS As List(Of Object) = ComboSelect.ItemsSource
                        ' H2 is the expected panel height: 24 for the search row, 23 more if the
                        ' text box is enabled, and a list area sized by item count. That area is
                        ' 83 for up to three items, 20 per item plus 3 for four items (also 83),
                        ' and 103 from five items up. With the text box and 10 items, H2 = 23 + 24
                        ' + 103 = 150.
                        If T_Input.IsEnabled Then H1 = 23
                        If CS.Count <= 3 Then
                            H2 = H1 + 24 + 83
                        ElseIf CS.Count >= 5 Then
                            H2 = H1 + 24 + 103
                        Else
                            H2 = H1 + 24 + CS.Count * 20 + 3
                        End If
                        ' The width comes from the measured RenderSize, so UpdateLayout must run
                        ' first. If the panel would pass the right edge, it is shifted left to
                        ' leave a 6 margin.
                        ComboPanel.UpdateLayout()
                        W1 = ComboPanel.RenderSize.Width
                        ' Keeps the panel inside the view: when H0 + H2 + 42 reaches ActualHeight,
                        ' the panel moves up to end there. For example, ActualHeight 600, H0 500
                        ' and H2 150 give 692, so H0 becomes 408.
                        If H0 + H2 + 42 >= Me.ActualHeight Then H0 = H0 - (H0 + H2 + 42 - Me.ActualHeight)
                        If W0 + W1 >= Me.ActualWidth Then W0 = W0 - (W0 + W1 + 6 - Me.ActualWidth)
                        T_Find.Focus()
                        ComboPanel.Margin = New Thickness(W0, H0, 0, 0)
                        ExcelView.EndEdit()
                        ExcelView.ReleaseLock()
                        Exit Sub
                    End If
                End If
                ' Releases the lock on each pass that does not open the panel, matching the
                ' GetLock at the top of the loop.
                ExcelView.ReleaseLock()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs when a list window closes. It clears Events, runs CopyOcx with sheet protection lifted
    ''' when IsProtect is set, restores protection, and detaches the list from the window.
    ''' </summary>
    Private Sub ListWindowClose(sender As Object, e As System.EventArgs)
        Events = False
        If IsProtect = True Then KBModule.ProtectExcel(False, ExcelView.ActiveWorkbook)
        CopyOcx() '复制复选框和单选框
        If IsProtect = True Then KBModule.ProtectExcel(True, ExcelView.ActiveWorkbook)
        CType(sender, C1.WPF.C1Window).Content = Nothing
        ExcelView.Focus()
    End Sub
    ''' <summary>
    ''' The Add button's Tag holds the text passed to ExeFormula along with 8 and 4, and it must be
    ''' set because ToString on Nothing throws. Focus returns to the sheet only when ExeFormula
    ''' returns True.
    ''' </summary>
    Private Sub ListWindowAdd(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim T As Button = DirectCast(sender, Button)
        If ExeFormula(8, 4, T.Tag.ToString, "") = True Then
            ExcelView.Focus()
        End If
    End Sub
#End Region
#Region "权限设置"
    ''' <summary>
    ''' Shows the print, preview and output buttons when any SYS_PURVIEW row grants the right and
    ''' the matching P1, P2 or O flag is False; it only shows buttons and never hides them. The
    ''' result is False only in add mode (TYPE 1) with SCE set and no row granting REPORTADD. In
    ''' that case an empty table also returns False and changes no button.
    ''' </summary>
    Private Function SetPurview(ByVal P1 As Boolean, ByVal P2 As Boolean, ByVal O As Boolean) As Boolean
        Dim P3 As Boolean
        Dim i2 As Boolean = False
        For I = 1 To Ds.Tables("SYS_PURVIEW").Rows.Count
            If CBool(Ds.Tables("SYS_PURVIEW").Rows(I - 1)("REPORTPRINT")) And P1 = False And B_Print.Visibility = Visibility.Collapsed Then
                B_Print.Visibility = Visibility.Visible
            End If
            If CBool(Ds.Tables("SYS_PURVIEW").Rows(I - 1)("REPORTPRINT")) And P2 = False And B_PrintPreview.Visibility = Visibility.Collapsed Then
                B_PrintPreview.Visibility = Visibility.Visible
            End If
            If CBool(Ds.Tables("SYS_PURVIEW").Rows(I - 1)("REPORTOUT")) And O = False And B_Outpt.Visibility = Visibility.Collapsed Then
                B_Outpt.Visibility = Visibility.Visible
            End If
            If CBool(Ds.Tables("SYS_PURVIEW").Rows(I - 1)("REPORTADD")) Then i2 = True
        Next
        If [TYPE] = 1 And i2 = False And Me.SCE IsNot Nothing Then
            P3 = False
        Else
            P3 = True
        End If
        Return P3
    End Function
#End Region
End Class
