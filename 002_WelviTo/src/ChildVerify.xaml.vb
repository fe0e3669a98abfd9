' Edits the data validation rule of the selected range in workbook EW from a dialog hosted in
' window W. Both fields must be set before the dialog loads. On load, the rule of the selection's
' top-left cell is copied into the controls. OK deletes the selection's rule and, unless the type
' is 0, rebuilds it from the controls. Clear only deletes it, and Cancel just closes. Every
' workbook access runs between GetLock and ReleaseLock on the WorkbookSet.
Imports C1.WPF.Extended
Imports System.Windows
Imports SpreadsheetGear
Public Class ChildVerify
    Public W As C1.WPF.C1Window
    Public EW As IWorkbook

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        Try
            EW.WorkbookSet.GetLock()
            ' The old rule is deleted first, so choosing type index 0 leaves the selection with no
            ' validation at all.
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.Delete()
            ' Return Nothing from an enum function yields the enum's zero value, and that value is
            ' what this test treats as "no rule".
            If GetValidationType() <> Nothing Then
                ' T_Value2 is sent even for one-bound operators; the selection handlers clear it
                ' to "" whenever it is hidden.
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.Add(GetValidationType(), GetAlertStyle(), GetValidationOperator(), T_Value1.Text, T_Value2.Text)
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.IgnoreBlank = C_IsNull.IsChecked.Value
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.ShowInputMessage = C_MsgEnable.IsChecked.Value
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.InputTitle = T_MsgTitle.Text
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.InputMessage = T_MsgInfo.Text
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.ShowError = C_ErrEnable.IsChecked.Value
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.ErrorTitle = T_ErrTitle.Text
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.ErrorMessage = T_ErrInfo.Text
                ' The in-cell dropdown is always switched on, whatever the chosen type.
                EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.InCellDropdown = True
            End If
            EW.WorkbookSet.ReleaseLock()
            ' The window closes only on success; after an error it stays open so the user can
            ' correct the input.
            W.Close()
        Catch ex As Exception
            ' HasLock guards the case where GetLock itself threw, so no lock that was never taken
            ' gets released.
            If EW.WorkbookSet.HasLock Then EW.WorkbookSet.ReleaseLock()
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Maps type combo indices 1 to 7 to validation types; index 0, -1 or anything above 7 gives
    ''' the enum's zero value.
    ''' </summary>
    Function GetValidationType() As ValidationType
        If C_Type1.SelectedIndex = 1 Then
            Return ValidationType.WholeNumber
        ElseIf C_Type1.SelectedIndex = 2 Then
            Return ValidationType.Decimal
        ElseIf C_Type1.SelectedIndex = 3 Then
            Return ValidationType.List
        ElseIf C_Type1.SelectedIndex = 4 Then
            Return ValidationType.Date
        ElseIf C_Type1.SelectedIndex = 5 Then
            Return ValidationType.Time
        ElseIf C_Type1.SelectedIndex = 6 Then
            Return ValidationType.TextLength
        ElseIf C_Type1.SelectedIndex = 7 Then
            Return ValidationType.Custom
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Index 0 gives Stop and 1 gives Warning; index 2 and every other index, including -1, give
    ''' Information.
    ''' </summary>
    Function GetAlertStyle() As ValidationAlertStyle
        If C_ErrStyle.SelectedIndex = 0 Then
            Return ValidationAlertStyle.Stop
        ElseIf C_ErrStyle.SelectedIndex = 1 Then
            Return ValidationAlertStyle.Warning
        Else
            If C_ErrStyle.SelectedIndex = 2 Then
                Return ValidationAlertStyle.Information
            End If
            Return ValidationAlertStyle.Information
        End If
    End Function
    ''' <summary>
    ''' Maps indices 0 to 7 in order; -1 or an out-of-range index falls back to Between.
    ''' </summary>
    Function GetValidationOperator() As ValidationOperator
        If C_Type2.SelectedIndex = 0 Then
            Return ValidationOperator.Between
        ElseIf C_Type2.SelectedIndex = 1 Then
            Return ValidationOperator.NotBetween
        ElseIf C_Type2.SelectedIndex = 2 Then
            Return ValidationOperator.EqualTo
        ElseIf C_Type2.SelectedIndex = 3 Then
            Return ValidationOperator.NotEqualTo
        ElseIf C_Type2.SelectedIndex = 4 Then
            Return ValidationOperator.GreaterThan
        ElseIf C_Type2.SelectedIndex = 5 Then
            Return ValidationOperator.LessThan
        ElseIf C_Type2.SelectedIndex = 6 Then
            Return ValidationOperator.GreaterThanOrEqualTo
        ElseIf C_Type2.SelectedIndex = 7 Then
            Return ValidationOperator.LessThanOrEqualTo
        Else
            Return ValidationOperator.Between
        End If
    End Function

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub
    Private Sub ChildVerify_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler makes the controls load from the workbook once, even if Loaded
        ' fires again.
        RemoveHandler Me.Loaded, AddressOf ChildVerify_Loaded
        EW.WorkbookSet.GetLock()
        ' Only the top-left cell is read, so a selection with mixed rules shows that one cell's
        ' rule.
        Dim r As IRange = EW.ActiveWorksheet.WindowInfo.RangeSelection.Cells(0, 0)
        If r.HasValidation AndAlso r.ValidationDefined Then
            C_IsNull.IsChecked = r.Validation.IgnoreBlank
            ' The enum values are assigned directly as indices. A saved rule loads back correctly
            ' only if each combo's item positions equal the enum's numeric values.
            C_Type1.SelectedIndex = r.Validation.Type
            C_Type2.SelectedIndex = r.Validation.Operator
            T_Value1.Text = r.Validation.Formula1
            T_Value2.Text = r.Validation.Formula2

            C_MsgEnable.IsChecked = r.Validation.ShowInputMessage
            T_MsgTitle.Text = r.Validation.InputTitle
            T_MsgInfo.Text = r.Validation.InputMessage

            C_ErrStyle.SelectedIndex = r.Validation.AlertStyle
            C_ErrEnable.IsChecked = r.Validation.ShowError
            T_ErrTitle.Text = r.Validation.ErrorTitle
            T_ErrInfo.Text = r.Validation.ErrorMessage
        End If
        EW.WorkbookSet.ReleaseLock()
    End Sub

    Private Sub B_Clear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Clear.Click
        Try
            EW.WorkbookSet.GetLock()
            EW.ActiveWorksheet.WindowInfo.RangeSelection.Validation.Delete()
            EW.WorkbookSet.ReleaseLock()
        Catch ex As Exception
            If EW.WorkbookSet.HasLock Then EW.WorkbookSet.ReleaseLock()
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
        ' Unlike OK, Clear closes the window even after an error.
        W.Close()
    End Sub

    Private Sub C_Type1_SelectedItemChanged(ByVal sender As System.Object, ByVal e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles C_Type1.SelectedItemChanged
        ' The handler can fire while XAML is still initialising, before the other controls exist.
        If C_Type2 Is Nothing Then Exit Sub
        ' Index 0 means no rule: the value inputs are hidden and the second value is blanked so it
        ' is not saved.
        If C_Type1.SelectedIndex = 0 Then
            C_IsNull.IsEnabled = False
            C_Type2.IsEnabled = False
            Label3.Visibility = Visibility.Collapsed
            Label4.Visibility = Visibility.Collapsed
            T_Value1.Visibility = Visibility.Collapsed
            T_Value2.Visibility = Visibility.Collapsed
            T_Value2.Text = ""
            Exit Sub
        End If
        ' Indices 3 and 7 map to List and Custom, so the operator combo is disabled. Its current
        ' index still decides at 140 whether the second value shows.
        If C_Type1.SelectedIndex = 3 Or C_Type1.SelectedIndex = 7 Then
            C_Type2.IsEnabled = False
        Else
            C_Type2.IsEnabled = True
        End If
        ' Indices 0 and 1 are Between and NotBetween, the only operators that take two bounds. For
        ' example, with operator index 4 (GreaterThan) the second box is hidden and emptied.
        If C_Type2.SelectedIndex = 0 Or C_Type2.SelectedIndex = 1 Then
            Label4.Visibility = Visibility.Visible
            T_Value2.Visibility = Visibility.Visible
        Else
            Label4.Visibility = Visibility.Collapsed
            T_Value2.Visibility = Visibility.Collapsed
            T_Value2.Text = ""
        End If

        C_IsNull.IsEnabled = True
        Label3.Visibility = Visibility.Visible
        T_Value1.Visibility = Visibility.Visible
    End Sub

    Private Sub C_Type2_SelectedItemChanged(ByVal sender As System.Object, ByVal e As C1.WPF.PropertyChangedEventArgs(Of Object)) Handles C_Type2.SelectedItemChanged
        ' This guard covers events raised during initialisation, before T_Value2 is created.
        If T_Value2 Is Nothing Then Exit Sub
        If C_Type2.SelectedIndex = 0 Or C_Type2.SelectedIndex = 1 Then
            Label4.Visibility = Visibility.Visible
            T_Value2.Visibility = Visibility.Visible
        Else
            Label4.Visibility = Visibility.Collapsed
            T_Value2.Visibility = Visibility.Collapsed
            T_Value2.Text = ""
        End If
    End Sub
End Class
