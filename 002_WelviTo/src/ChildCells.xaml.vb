' Backs a cell-formatting dialog hosted in a C1Window. It reads the border, protection, shadow,
' number-format and orientation state of the active sheet's selected range into the controls, and
' writes changes back when OK is pressed. Each checkbox's Tag records intent separately from
' IsChecked: Nothing means untouched, True means apply and False means clear. The click handlers
' set the Tags, and OKButton_Click reads them together with GetLineStyte and GetLineWeight, all
' while holding the workbook set lock. W and EW must be assigned before the control loads.
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class ChildCells
    Inherits UserControl

    ''' <summary>
    ''' Host window, closed by both OK and Cancel, so it must be set before either button is
    ''' pressed.
    ''' </summary>
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' Workbook whose active worksheet's current selection is read on load and edited on OK; the
    ''' Loaded handler dereferences it, so it must be set before the control is shown.
    ''' </summary>
    Public EW As SpreadsheetGear.IWorkbook


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub DesignCells_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Reads the selection under the workbook set lock. Setting IsChecked from code does not
        ' raise the checkboxes' Click events, so their Tags stay Nothing and OK will not rewrite a
        ' border or protection flag the user never touched.
        EW.WorkbookSet.GetLock()


        '设置边框
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeTop).LineStyle <> SpreadsheetGear.LineStyle.None Then
            C_UpLine.IsChecked = True
        End If

        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeBottom).LineStyle <> SpreadsheetGear.LineStyle.None Then
            C_UnderLine.IsChecked = True
        End If
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeLeft).LineStyle <> SpreadsheetGear.LineStyle.None Then
            C_LeftLine.IsChecked = True
        End If
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeRight).LineStyle <> SpreadsheetGear.LineStyle.None Then
            C_RightLine.IsChecked = True
        End If
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.InsideHorizontal).LineStyle <> SpreadsheetGear.LineStyle.None Then
            C_HorizontalLine.IsChecked = True
        End If
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.InsideVertical).LineStyle <> SpreadsheetGear.LineStyle.None Then
            C_VerticalLine.IsChecked = True
        End If
        '保护
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Locked = True Then
            C_Lock.IsChecked = True
        End If
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.FormulaHidden = True Then
            C_Hide.IsChecked = True
        End If
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Font.Shadow = True Then
            C_EDIT.IsChecked = True
        End If
        'Sample
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.NumberFormatDefined = True Then
            ' Assigning Text raises C_Sample_TextChanged, which sets C_Sample.Tag, so a defined
            ' format read here is written back unchanged on OK even if the user never edits it.
            C_Sample.Text = EW.ActiveWorksheet.WindowInfo.RangeSelection.NumberFormat
        End If
        '方向
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.Orientation = 255 Then
            ' The code pairs orientation 255 with R_WZCZ; any other value is shown through T_WZJD
            ' instead.
            R_WZCZ.IsChecked = True
        Else
            ' For example, an orientation of 30 sets T_WZJD to 30, and OK writes 30 back because
            ' the value is non-zero, unless the user changes it.
            T_WZJD.Value = EW.ActiveWorksheet.WindowInfo.RangeSelection.Orientation
        End If

        EW.WorkbookSet.ReleaseLock()

    End Sub
    ' 执行关闭按钮的代码
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        ' Closes without touching the workbook, so no lock is taken here.
        W.Close()
    End Sub
    Private Sub C_InsideLine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_InsideLine.Click
        ' Setting IsChecked from code raises no Click on the inner boxes, so their Tags are set
        ' here too; otherwise OK would treat them as untouched and skip them.
        C_HorizontalLine.IsChecked = C_InsideLine.IsChecked
        C_VerticalLine.IsChecked = C_InsideLine.IsChecked
        C_HorizontalLine.Tag = C_InsideLine.IsChecked
        C_VerticalLine.Tag = C_InsideLine.IsChecked

    End Sub
    Private Sub C_SlashLine1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_SlashLine1.Click
        ' The diagonal boxes are not re-marked by the color or style handlers, so only these
        ' clicks mark them for OK.
        C_SlashLine1.Tag = C_SlashLine1.IsChecked
    End Sub

    Private Sub C_SlashLine2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_SlashLine2.Click
        C_SlashLine2.Tag = C_SlashLine2.IsChecked
    End Sub

    Private Sub C_UpLine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_UpLine.Click
        ' Any click, on or off, marks the edge as touched: True adds it on OK, False clears it.
        C_UpLine.Tag = C_UpLine.IsChecked
    End Sub

    Private Sub C_UnderLine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_UnderLine.Click
        C_UnderLine.Tag = C_UnderLine.IsChecked
    End Sub

    Private Sub C_LeftLine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_LeftLine.Click
        C_LeftLine.Tag = C_LeftLine.IsChecked
    End Sub

    Private Sub C_RightLine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_RightLine.Click
        C_RightLine.Tag = C_RightLine.IsChecked
    End Sub

    Private Sub C_HorizontalLine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_HorizontalLine.Click
        C_HorizontalLine.Tag = C_HorizontalLine.IsChecked
    End Sub

    Private Sub C_VerticalLine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_VerticalLine.Click
        C_VerticalLine.Tag = C_VerticalLine.IsChecked
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        ' Everything up to the Finally runs under the workbook set lock, and the Finally releases
        ' it even if a write throws. W.Close sits after the Try, so on an exception the window
        ' stays open.
        EW.WorkbookSet.GetLock()
        Try

        '设置边框
        Dim b As SpreadsheetGear.IBorder
        Dim LineColor As SpreadsheetGear.Color
        ' Only the red, green and blue channels of the picker are copied. The color is built every
        ' time but applied only when C_ColorLine.Tag is True, which happens after the color or the
        ' style has been changed.
        LineColor = SpreadsheetGear.Color.FromArgb(CInt(C_ColorLine.SelectedColor.R), CInt(C_ColorLine.SelectedColor.G), CInt(C_ColorLine.SelectedColor.B))

        ' Each edge follows the same three-way rule on its Tag. True applies GetLineStyte, the
        ' color if flagged, and the weight unless GetLineWeight returns -1. False sets LineStyle
        ' to None, and Nothing leaves the edge as it is. For example, with C_Style at index 2 a
        ' marked top edge becomes Continuous Medium.
        If C_UpLine.Tag = True Then
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeTop)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        ' The Is Nothing test keeps an untouched edge from being cleared, so only an explicit
        ' uncheck removes it.
        If (Not C_UpLine.Tag Is Nothing) AndAlso (C_UpLine.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeTop).LineStyle = SpreadsheetGear.LineStyle.None
        End If



        If C_UnderLine.Tag = True Then
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeBottom)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        If (Not C_UnderLine.Tag Is Nothing) AndAlso (C_UnderLine.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeBottom).LineStyle = SpreadsheetGear.LineStyle.None
        End If

        If C_LeftLine.Tag = True Then
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeLeft)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        If (Not C_LeftLine.Tag Is Nothing) AndAlso (C_LeftLine.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeLeft).LineStyle = SpreadsheetGear.LineStyle.None
        End If

        If C_RightLine.Tag = True Then
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeRight)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        If (Not C_RightLine.Tag Is Nothing) AndAlso (C_RightLine.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.EdgeRight).LineStyle = SpreadsheetGear.LineStyle.None
        End If

        If C_HorizontalLine.Tag = True Then
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.InsideHorizontal)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        If (Not C_HorizontalLine.Tag Is Nothing) AndAlso (C_HorizontalLine.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.InsideHorizontal).LineStyle = SpreadsheetGear.LineStyle.None
        End If

        If C_HorizontalLine.Tag = True Then
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.InsideHorizontal)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        If (Not C_HorizontalLine.Tag Is Nothing) AndAlso (C_HorizontalLine.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.InsideHorizontal).LineStyle = SpreadsheetGear.LineStyle.None
        End If

        If C_VerticalLine.Tag = True Then
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.InsideVertical)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        If (Not C_VerticalLine.Tag Is Nothing) AndAlso (C_VerticalLine.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.InsideVertical).LineStyle = SpreadsheetGear.LineStyle.None
        End If

        If C_SlashLine1.Tag = True Then
            ' DiagonalDown and DiagonalUp are driven only by the two slash boxes' own clicks.
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.DiagonalDown)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        If (Not C_SlashLine1.Tag Is Nothing) AndAlso (C_SlashLine1.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.DiagonalDown).LineStyle = SpreadsheetGear.LineStyle.None
        End If

        If C_SlashLine2.Tag = True Then
            b = EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.DiagonalUp)
            b.LineStyle = GetLineStyte()
            If C_ColorLine.Tag = True Then
                b.Color = LineColor
            End If
            If GetLineWeight() <> -1 Then
                b.Weight = GetLineWeight()
            End If
        End If
        If (Not C_SlashLine2.Tag Is Nothing) AndAlso (C_SlashLine2.Tag = False) Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Borders(SpreadsheetGear.BordersIndex.DiagonalUp).LineStyle = SpreadsheetGear.LineStyle.None
        End If
        '保护
        If Not C_Lock.Tag Is Nothing Then
            ' Locked and FormulaHidden are written only after the user has clicked the box; the
            ' state read on load does not set the Tag.
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Locked = C_Lock.Tag
        End If

        If Not C_Hide.Tag Is Nothing Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.FormulaHidden = C_Hide.Tag
        End If
        ' Unlike the other settings, Shadow is written on every OK from the current IsChecked
        ' state.
        EW.ActiveWorksheet.WindowInfo.RangeSelection.Font.Shadow = C_EDIT.IsChecked
        'Sample
        If Not C_Sample.Tag Is Nothing Then
            ' Written whenever C_Sample.Tag is set. Any text change sets it, including changes
            ' made by the Loaded, C_Type and C_Format handlers.
            EW.ActiveWorksheet.WindowInfo.RangeSelection.NumberFormat = C_Sample.Text
        End If
        '方向
        If R_WZSP.IsChecked = True Then
            ' The three orientation writes run in order, so a non-zero T_WZJD value wins over both
            ' radio buttons: with R_WZCZ checked and T_WZJD at 45, the result is 45. A zero T_WZJD
            ' keeps whichever radio value was set, or the existing orientation if neither is
            ' checked.
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Orientation = 0
        End If
        If R_WZCZ.IsChecked = True Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Orientation = 255
        End If
        If Not T_WZJD.Value = 0 Then
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Orientation = T_WZJD.Value
        End If

        Finally
            EW.WorkbookSet.ReleaseLock()
        End Try

        W.Close()
    End Sub
    ''' <summary>
    ''' Maps C_Style's index to a line style. Index 0 gives None, 1 to 3 give Continuous, 4 gives
    ''' Double, and any other index, including -1 for no selection, falls back to None. Index 0
    ''' therefore makes marked edges disappear rather than skipping them.
    ''' </summary>
    Private Function GetLineStyte() As SpreadsheetGear.LineStyle
        Dim s As SpreadsheetGear.LineStyle = SpreadsheetGear.LineStyle.None
        If C_Style.SelectedIndex = 0 Then
            s = SpreadsheetGear.LineStyle.None
        ElseIf C_Style.SelectedIndex = 1 Then
            s = SpreadsheetGear.LineStyle.Continuous
        ElseIf C_Style.SelectedIndex = 2 Then
            s = SpreadsheetGear.LineStyle.Continuous
        ElseIf C_Style.SelectedIndex = 3 Then
            s = SpreadsheetGear.LineStyle.Continuous
        ElseIf C_Style.SelectedIndex = 4 Then
            s = SpreadsheetGear.LineStyle.Double
        End If
        Return s
    End Function
    ''' <summary>
    ''' Supplies the weight that goes with GetLineStyte, only for indexes 1 to 3 (Thin, Medium,
    ''' Thick). Every other index returns -1, which OK treats as "leave the weight unchanged", so
    ''' index 4 draws Double lines at the existing weight.
    ''' </summary>
    Private Function GetLineWeight() As SpreadsheetGear.BorderWeight
        Dim s As SpreadsheetGear.BorderWeight = -1
        If C_Style.SelectedIndex = 1 Then
            s = SpreadsheetGear.BorderWeight.Thin
        ElseIf C_Style.SelectedIndex = 2 Then
            s = SpreadsheetGear.BorderWeight.Medium
        ElseIf C_Style.SelectedIndex = 3 Then
            s = SpreadsheetGear.BorderWeight.Thick
        End If
        Return s
    End Function
    Private Sub C_OutsideLine_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles C_OutsideLine.Click
        ' The four edge boxes get both IsChecked and Tag, because changing IsChecked from code
        ' raises no Click on them.
        C_UpLine.IsChecked = C_OutsideLine.IsChecked
        C_UnderLine.IsChecked = C_OutsideLine.IsChecked
        C_LeftLine.IsChecked = C_OutsideLine.IsChecked
        C_RightLine.IsChecked = C_OutsideLine.IsChecked
        C_UpLine.Tag = C_OutsideLine.IsChecked
        C_UnderLine.Tag = C_OutsideLine.IsChecked
        C_LeftLine.Tag = C_OutsideLine.IsChecked
        C_RightLine.Tag = C_OutsideLine.IsChecked

    End Sub

    Private Sub C_ColorLine_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles C_ColorLine.SelectedColorChanged
        ' A new color flags C_ColorLine so OK applies it. It also re-marks every currently checked
        ' edge and inside line, so the color reaches lines that were loaded as checked but never
        ' clicked. Diagonal boxes are not re-marked.
        C_ColorLine.Tag = True
        If C_UpLine.IsChecked = True Then
            C_UpLine.Tag = True
        End If
        If C_UnderLine.IsChecked = True Then
            C_UnderLine.Tag = True
        End If
        If C_LeftLine.IsChecked = True Then
            C_LeftLine.Tag = True
        End If
        If C_RightLine.IsChecked = True Then
            C_RightLine.Tag = True
        End If
        If C_HorizontalLine.IsChecked = True Then
            C_HorizontalLine.Tag = True
        End If
        If C_VerticalLine.IsChecked = True Then
            C_VerticalLine.Tag = True
        End If

    End Sub

    Private Sub C_Style_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles C_Style.SelectionChanged
        ' The guard covers SelectionChanged firing while the XAML is still loading, before
        ' C_ColorLine exists. A style change also flags the color, so OK applies the picker's
        ' current color together with the new style to every checked edge and inside line.
        If Not C_ColorLine Is Nothing Then
            C_ColorLine.Tag = True

            If C_UpLine.IsChecked = True Then
                C_UpLine.Tag = True
            End If
            If C_UnderLine.IsChecked = True Then
                C_UnderLine.Tag = True
            End If
            If C_LeftLine.IsChecked = True Then
                C_LeftLine.Tag = True
            End If
            If C_RightLine.IsChecked = True Then
                C_RightLine.Tag = True
            End If
            If C_HorizontalLine.IsChecked = True Then
                C_HorizontalLine.Tag = True
            End If
            If C_VerticalLine.IsChecked = True Then
                C_VerticalLine.Tag = True
            End If
        End If
    End Sub

    Private Sub C_Lock_Click(sender As Object, e As RoutedEventArgs) Handles C_Lock.Click
        ' Protection flags are written only once clicked, and Tag takes the box's IsChecked value.
        C_Lock.Tag = C_Lock.IsChecked
    End Sub

    Private Sub C_Hide_Click(sender As Object, e As RoutedEventArgs) Handles C_Hide.Click
        C_Hide.Tag = C_Hide.IsChecked
    End Sub

    Private Sub C_Type_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles C_Type.SelectionChanged
        ' Guards against the event firing during loading, before C_Format exists. The branches
        ' match the selected item's literal caption, so a caption changed in the XAML matches no
        ' branch and leaves the list as it was.
        If Not C_Format Is Nothing Then
            If C_Type.SelectedItem.Content.ToString = "常规" Then
                ' Clearing the list drops C_Format's selection, which can raise
                ' C_Format_SelectionChanged with no selected item; that handler ignores it.
                C_Format.Items.Clear()
                C_Format.Items.Add("General")
                ' Only this branch and the text branch set C_Sample directly; the others wait for
                ' the user to pick a code in C_Format.
                C_Sample.Text = "General"
            ElseIf C_Type.SelectedItem.Content.ToString = "数字" Then
                C_Format.Items.Clear()
                C_Format.Items.Add("0")
                C_Format.Items.Add("0.00")
                C_Format.Items.Add("#,##0")
                C_Format.Items.Add("#,##0.00")
                C_Format.Items.Add("_(#,##0_);(#,##0)")
                C_Format.Items.Add("_(#,##0_);[Red](#,##0)")
                C_Format.Items.Add("_(#,##0.00_);(#,##0.00)")
                C_Format.Items.Add("_(#,##0.00_);[Red](#,##0.00)")
                C_Format.Items.Add("_(* #,##0_);_(* (#,##0);_(* ""-""_);_(@_)")
                C_Format.Items.Add("_(* #,##0.00_);_(* (#,##0.00);_(* ""-""??_);_(@_)")
            ElseIf C_Type.SelectedItem.Content.ToString = "货币" Then
                C_Format.Items.Clear()
                C_Format.Items.Add("¥#,##0_);(¥#,##0)")
                C_Format.Items.Add("¥#,##0_);[Red](¥#,##0)")
                C_Format.Items.Add("¥#,##0.00_);(¥#,##0.00)")
                C_Format.Items.Add("¥#,##0.00_);[Red](¥#,##0.00)")
                C_Format.Items.Add("¥#,##0.00;¥-#,##0.00")
                C_Format.Items.Add("_(¥* #,##0_);_(¥* (#,##0);_(¥* ""-""_);_(@_)")
                C_Format.Items.Add("_(¥* #,##0.00_);_(¥* (#,##0.00);_(¥* ""-""??_);_(@_)")
            ElseIf C_Type.SelectedItem.Content.ToString = "日期" Then
                C_Format.Items.Clear()
                C_Format.Items.Add("yyyy""年""m""月""d""日"";@")
                C_Format.Items.Add("yyyy""年""m""月"";@")
                C_Format.Items.Add("m""月""d""日"";@")
                C_Format.Items.Add("yyyy-mm-dd")
                C_Format.Items.Add("d-mmm-yy")
                C_Format.Items.Add("d-mmm")
                C_Format.Items.Add("mmm-yy")
                C_Format.Items.Add("yyyy-mm-dd h:mm")
                C_Format.Items.Add("yyyy-mm-dd hh:mm:ss")
            ElseIf C_Type.SelectedItem.Content.ToString = "时间" Then
                C_Format.Items.Clear()
                C_Format.Items.Add("h:mm AM/PM")
                C_Format.Items.Add("h:mm:ss AM/PM")
                C_Format.Items.Add("h:mm")
                C_Format.Items.Add("h:mm:ss")
                C_Format.Items.Add("yyyy-mm-dd h:mm")
                C_Format.Items.Add("yyyy-mm-dd hh:mm:ss")
                C_Format.Items.Add("mm:ss")
                C_Format.Items.Add("[h]:mm:ss")
                C_Format.Items.Add("mm:ss.0")
            ElseIf C_Type.SelectedItem.Content.ToString = "百分比" Then
                C_Format.Items.Clear()
                C_Format.Items.Add("0%")
                C_Format.Items.Add("0.00%")
            ElseIf C_Type.SelectedItem.Content.ToString = "分数" Then
                C_Format.Items.Clear()
                C_Format.Items.Add("# ?/?")
                C_Format.Items.Add("# ??/??")
            ElseIf C_Type.SelectedItem.Content.ToString = "科学记数" Then
                C_Format.Items.Clear()
                C_Format.Items.Add("0.00E+00")
                C_Format.Items.Add("##0.0E+0")
            ElseIf C_Type.SelectedItem.Content.ToString = "文本" Then
                C_Format.Items.Clear()
                C_Format.Items.Add("@")
                C_Sample.Text = "@"
            ElseIf C_Type.SelectedItem.Content.ToString = "其他" Then
                C_Format.Items.Clear()
                C_Format.Items.Add(";;;")
            End If

        End If
    End Sub

    Private Sub C_Format_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles C_Format.SelectionChanged
        ' The null check is needed because clearing the list in C_Type_SelectionChanged leaves
        ' nothing selected.
        If Not C_Format.SelectedItem Is Nothing Then
            C_Sample.Text = C_Format.SelectedItem.ToString()
            ' Set here as well as in C_Sample_TextChanged because picking a code equal to the
            ' current text raises no TextChanged, yet the choice should still be written on OK.
            C_Sample.Tag = True
        End If

    End Sub

    Private Sub C_Sample_TextChanged(sender As Object, e As TextChangedEventArgs) Handles C_Sample.TextChanged
        ' Any change to the text, typed or set by code, marks the format for writing on OK.
        C_Sample.Tag = True
    End Sub
End Class
