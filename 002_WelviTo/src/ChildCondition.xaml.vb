' Lets the user view and edit up to three conditional formats on the selected range of a
' spreadsheet workbook, shown as three rows of controls. On load, the range's existing format
' conditions are read into the rows under the workbook-set lock. Changing a row's type or operator
' combo shows or hides that row's second value box. OK replaces all of the range's conditions with
' the rows whose type index is above zero. OK and Cancel close the hosting window. The caller must
' set both public fields before the control loads.
Imports System.Windows
Imports System.Windows.Controls

Public Class ChildCondition
    ''' <summary>
    ''' Hosting window. OK and Cancel close it, so it must be assigned before either button is
    ''' clicked.
    ''' </summary>
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' Workbook whose active sheet's selected range is read and edited. Every access is wrapped in
    ''' GetLock/ReleaseLock on its workbook set.
    ''' </summary>
    Public EW As SpreadsheetGear.IWorkbook
    Private Sub ChildCondition_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            EW.WorkbookSet.GetLock()
            Try
            ' Conditions are read in collection order, and condition i goes to row i through the
            ' zero-based Item(i - 1). A range with no conditions leaves every row as designed, and
            ' any conditions after the third are not shown.
            For i As Integer = 1 To EW.ActiveWorksheet.WindowInfo.RangeSelection.FormatConditions.Count
                If i = 1 Then
                    With EW.ActiveWorksheet.WindowInfo.RangeSelection.FormatConditions.Item(i - 1)
                        ' The type combo index equals the condition's Type value, so index 0 means
                        ' no condition. OK relies on this when it skips rows whose index is 0.
                        C_Type1.SelectedIndex = .Type
                        ' Operator values start at 1 and combo items at 0, so operator 1 maps to
                        ' item 0. OK adds the 1 back.
                        C_CO1.SelectedIndex = .Operator - 1
                        T_Value11.Text = .Formula1
                        T_Value12.Text = .Formula2
                        ' The four radio buttons per row cover the four bold/italic combinations:
                        ' plain, italic, bold, and bold italic.
                        If .Font.Italic = False And .Font.Bold = False Then
                            T_Font11.IsChecked = True
                        ElseIf .Font.Italic = True And .Font.Bold = False Then
                            T_Font12.IsChecked = True
                        ElseIf .Font.Italic = False And .Font.Bold = True Then
                            T_Font13.IsChecked = True
                        ElseIf .Font.Italic = True And .Font.Bold = True Then
                            T_Font14.IsChecked = True
                        End If
                        ' Font colour is always shown fully opaque, whatever alpha the condition
                        ' holds.
                        T_Font15.SelectedColor = Windows.Media.Color.FromArgb(255, .Font.Color.R, .Font.Color.G, .Font.Color.B)
                        ' A pattern of 0 means no fill, so the picker gets alpha 0. OK turns alpha
                        ' 0 back into pattern 0, so an unfilled condition keeps no fill when the
                        ' dialog is confirmed unchanged.
                        If .Interior.Pattern = 0 Then
                            T_Back11.SelectedColor = Windows.Media.Color.FromArgb(0, .Interior.Color.R, .Interior.Color.G, .Interior.Color.B)
                        Else
                            T_Back11.SelectedColor = Windows.Media.Color.FromArgb(.Interior.Color.A, .Interior.Color.R, .Interior.Color.G, .Interior.Color.B)
                        End If
                    End With
                ElseIf i = 2 Then
                    With EW.ActiveWorksheet.WindowInfo.RangeSelection.FormatConditions.Item(i - 1)
                        C_Type2.SelectedIndex = .Type
                        C_CO2.SelectedIndex = .Operator - 1
                        T_Value21.Text = .Formula1
                        T_Value22.Text = .Formula2
                        If .Font.Italic = False And .Font.Bold = False Then
                            T_Font21.IsChecked = True
                        ElseIf .Font.Italic = True And .Font.Bold = False Then
                            T_Font22.IsChecked = True
                        ElseIf .Font.Italic = False And .Font.Bold = True Then
                            T_Font23.IsChecked = True
                        ElseIf .Font.Italic = True And .Font.Bold = True Then
                            T_Font24.IsChecked = True
                        End If
                        T_Font25.SelectedColor = Windows.Media.Color.FromArgb(255, .Font.Color.R, .Font.Color.G, .Font.Color.B)
                        If .Interior.Pattern = 0 Then
                            T_Back21.SelectedColor = Windows.Media.Color.FromArgb(0, .Interior.Color.R, .Interior.Color.G, .Interior.Color.B)
                        Else
                            T_Back21.SelectedColor = Windows.Media.Color.FromArgb(.Interior.Color.A, .Interior.Color.R, .Interior.Color.G, .Interior.Color.B)
                        End If
                    End With
                ElseIf i = 3 Then
                    With EW.ActiveWorksheet.WindowInfo.RangeSelection.FormatConditions.Item(i - 1)
                        C_Type3.SelectedIndex = .Type
                        C_CO3.SelectedIndex = .Operator - 1
                        T_Value31.Text = .Formula1
                        T_Value32.Text = .Formula2
                        If .Font.Italic = False And .Font.Bold = False Then
                            T_Font31.IsChecked = True
                        ElseIf .Font.Italic = True And .Font.Bold = False Then
                            T_Font32.IsChecked = True
                        ElseIf .Font.Italic = False And .Font.Bold = True Then
                            T_Font33.IsChecked = True
                        ElseIf .Font.Italic = True And .Font.Bold = True Then
                            T_Font34.IsChecked = True
                        End If
                        T_Font35.SelectedColor = Windows.Media.Color.FromArgb(255, .Font.Color.R, .Font.Color.G, .Font.Color.B)
                        If .Interior.Pattern = 0 Then
                            T_Back31.SelectedColor = Windows.Media.Color.FromArgb(0, .Interior.Color.R, .Interior.Color.G, .Interior.Color.B)
                        Else
                            T_Back31.SelectedColor = Windows.Media.Color.FromArgb(.Interior.Color.A, .Interior.Color.R, .Interior.Color.G, .Interior.Color.B)
                        End If
                    End With
                End If
            Next
            Finally
                ' The lock is released in Finally so that a failed read does not leave the
                ' workbook set locked. The outer Catch then shows the error.
                EW.WorkbookSet.ReleaseLock()
            End Try
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Type index 2 is the formula-expression type. It takes a single formula and no operator, so
    ''' the operator combo and second value box are hidden and the first box widens from 120 to 260.
    ''' The Nothing check guards against this event firing while the XAML is still creating
    ''' controls, before C_CO1 exists. With example values, picking type 2 collapses the operator,
    ''' and switching back to type 1 with operator item 0 restores the two-box layout.
    ''' </summary>
    Private Sub C_Type1_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles C_Type1.SelectedIndexChanged
        If Not C_CO1 Is Nothing Then
            If e.NewValue = 2 Then
                C_CO1.Visibility = Windows.Visibility.Collapsed
                T_Value11.Width = 260
                T_Value12.Visibility = Windows.Visibility.Collapsed
                T_T1.Visibility = Windows.Visibility.Collapsed
            Else
                C_CO1.Visibility = Windows.Visibility.Visible
                ' Only operator items 0 and 1, the two-value between and not-between operators,
                ' need the second box here. For other items, the single-box layout already set by
                ' the operator handler stays as it is.
                If C_CO1.SelectedIndex = 0 Or C_CO1.SelectedIndex = 1 Then
                    T_Value11.Width = 120
                    T_Value12.Visibility = Windows.Visibility.Visible
                    T_T1.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same layout rule as row 1, applied to row 2's controls.
    ''' </summary>
    Private Sub C_Type2_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles C_Type2.SelectedIndexChanged
        If Not C_CO2 Is Nothing Then
            If e.NewValue = 2 Then
                C_CO2.Visibility = Windows.Visibility.Collapsed
                T_Value21.Width = 260
                T_Value22.Visibility = Windows.Visibility.Collapsed
                T_T2.Visibility = Windows.Visibility.Collapsed
            Else
                C_CO2.Visibility = Windows.Visibility.Visible
                If C_CO2.SelectedIndex = 0 Or C_CO2.SelectedIndex = 1 Then
                    T_Value21.Width = 120
                    T_Value22.Visibility = Windows.Visibility.Visible
                    T_T2.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same layout rule as row 1, applied to row 3's controls.
    ''' </summary>
    Private Sub C_Type3_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles C_Type3.SelectedIndexChanged
        If Not C_CO3 Is Nothing Then
            If e.NewValue = 2 Then
                C_CO3.Visibility = Windows.Visibility.Collapsed
                T_Value31.Width = 260
                T_Value32.Visibility = Windows.Visibility.Collapsed
                T_T3.Visibility = Windows.Visibility.Collapsed
            Else
                C_CO3.Visibility = Windows.Visibility.Visible
                If C_CO3.SelectedIndex = 0 Or C_CO3.SelectedIndex = 1 Then
                    T_Value31.Width = 120
                    T_Value32.Visibility = Windows.Visibility.Visible
                    T_T3.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Operator items 0 and 1 map to operator values 1 and 2, which take two formulas. They get two
    ''' 120-wide boxes joined by T_T1. Any other operator uses one 260-wide box. For example, item 3
    ''' gives operator 4 and a single box.
    ''' </summary>
    Private Sub C_CO1_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles C_CO1.SelectedIndexChanged
        If Not T_T1 Is Nothing Then
            If e.NewValue = 0 Or e.NewValue = 1 Then
                T_Value11.Width = 120
                T_Value12.Visibility = Windows.Visibility.Visible
                T_T1.Visibility = Windows.Visibility.Visible
            Else
                T_Value11.Width = 260
                T_Value12.Visibility = Windows.Visibility.Collapsed
                T_T1.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same two-box rule as row 1, applied to row 2.
    ''' </summary>
    Private Sub C_CO2_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles C_CO2.SelectedIndexChanged
        If Not T_T2 Is Nothing Then
            If e.NewValue = 0 Or e.NewValue = 1 Then
                T_Value21.Width = 120
                T_Value22.Visibility = Windows.Visibility.Visible
                T_T2.Visibility = Windows.Visibility.Visible
            Else
                T_Value21.Width = 260
                T_Value22.Visibility = Windows.Visibility.Collapsed
                T_T2.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same two-box rule as row 1, applied to row 3.
    ''' </summary>
    Private Sub C_CO3_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles C_CO3.SelectedIndexChanged
        If Not T_T3 Is Nothing Then
            If e.NewValue = 0 Or e.NewValue = 1 Then
                T_Value31.Width = 120
                T_Value32.Visibility = Windows.Visibility.Visible
                T_T3.Visibility = Windows.Visibility.Visible
            Else
                T_Value31.Width = 260
                T_Value32.Visibility = Windows.Visibility.Collapsed
                T_T3.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        Try
            EW.WorkbookSet.GetLock()
            Try
            ' All existing conditions are deleted first, so OK replaces the whole set rather than
            ' merging. Rows are then added in order 1, 2, 3, and rows with type index 0 are
            ' skipped. That means a skipped middle row shifts later rows down one position on the
            ' next load.
            EW.ActiveWorksheet.WindowInfo.RangeSelection.FormatConditions.Delete()
            If C_Type1.SelectedIndex > 0 Then
                ' The operator item is shifted back to its 1-based value, and both text boxes are
                ' passed even when the second one is hidden, so Formula2 gets whatever text it
                ' holds.
                Dim FC1 As SpreadsheetGear.IFormatCondition = EW.ActiveWorksheet.WindowInfo.RangeSelection.FormatConditions.Add(C_Type1.SelectedIndex, C_CO1.SelectedIndex + 1, T_Value11.Text, T_Value12.Text)
                ' If no style radio is checked, Bold and Italic are left as the new condition
                ' created them.
                If T_Font11.IsChecked = True Then
                    FC1.Font.Bold = False
                    FC1.Font.Italic = False
                ElseIf T_Font12.IsChecked = True Then
                    FC1.Font.Bold = False
                    FC1.Font.Italic = True
                ElseIf T_Font13.IsChecked = True Then
                    FC1.Font.Bold = True
                    FC1.Font.Italic = False
                ElseIf T_Font14.IsChecked = True Then
                    FC1.Font.Bold = True
                    FC1.Font.Italic = True
                End If
                ' Unlike the load path, the picker's alpha is passed through as it is for the font
                ' colour.
                FC1.Font.Color = SpreadsheetGear.Color.FromArgb(T_Font15.SelectedColor.A, T_Font15.SelectedColor.R, T_Font15.SelectedColor.G, T_Font15.SelectedColor.B)
                ' Alpha 0 in the background picker means no fill, giving pattern 0. Any other
                ' alpha gives pattern 1 with the picker colour. Row 1 keeps the picker's alpha
                ' here.
                If T_Back11.SelectedColor.A = 0 Then
                    FC1.Interior.Pattern = 0
                Else
                    FC1.Interior.Pattern = 1
                    FC1.Interior.Color = SpreadsheetGear.Color.FromArgb(T_Back11.SelectedColor.A, T_Back11.SelectedColor.R, T_Back11.SelectedColor.G, T_Back11.SelectedColor.B)
                End If
            End If
            ' Row 2 follows the same steps as row 1.
            If C_Type2.SelectedIndex > 0 Then
                Dim FC2 As SpreadsheetGear.IFormatCondition = EW.ActiveWorksheet.WindowInfo.RangeSelection.FormatConditions.Add(C_Type2.SelectedIndex, C_CO2.SelectedIndex + 1, T_Value21.Text, T_Value22.Text)
                If T_Font21.IsChecked = True Then
                    FC2.Font.Bold = False
                    FC2.Font.Italic = False
                ElseIf T_Font22.IsChecked = True Then
                    FC2.Font.Bold = False
                    FC2.Font.Italic = True
                ElseIf T_Font23.IsChecked = True Then
                    FC2.Font.Bold = True
                    FC2.Font.Italic = False
                ElseIf T_Font24.IsChecked = True Then
                    FC2.Font.Bold = True
                    FC2.Font.Italic = True
                End If
                FC2.Font.Color = SpreadsheetGear.Color.FromArgb(T_Font25.SelectedColor.A, T_Font25.SelectedColor.R, T_Font25.SelectedColor.G, T_Font25.SelectedColor.B)
                ' Same fill rule as row 1, except the saved colour is forced to alpha 255.
                If T_Back21.SelectedColor.A = 0 Then
                    FC2.Interior.Pattern = 0
                Else
                    FC2.Interior.Pattern = 1
                    FC2.Interior.Color = SpreadsheetGear.Color.FromArgb(255, T_Back21.SelectedColor.R, T_Back21.SelectedColor.G, T_Back21.SelectedColor.B)
                End If
            End If
            ' Row 3 follows the same steps as row 1.
            If C_Type3.SelectedIndex > 0 Then
                Dim FC3 As SpreadsheetGear.IFormatCondition = EW.ActiveWorksheet.WindowInfo.RangeSelection.FormatConditions.Add(C_Type3.SelectedIndex, C_CO3.SelectedIndex + 1, T_Value31.Text, T_Value32.Text)
                If T_Font31.IsChecked = True Then
                    FC3.Font.Bold = False
                    FC3.Font.Italic = False
                ElseIf T_Font32.IsChecked = True Then
                    FC3.Font.Bold = False
                    FC3.Font.Italic = True
                ElseIf T_Font33.IsChecked = True Then
                    FC3.Font.Bold = True
                    FC3.Font.Italic = False
                ElseIf T_Font34.IsChecked = True Then
                    FC3.Font.Bold = True
                    FC3.Font.Italic = True
                End If
                FC3.Font.Color = SpreadsheetGear.Color.FromArgb(T_Font35.SelectedColor.A, T_Font35.SelectedColor.R, T_Font35.SelectedColor.G, T_Font35.SelectedColor.B)
                ' Same fill rule as row 1, with the colour forced to alpha 255 as in row 2.
                If T_Back31.SelectedColor.A = 0 Then
                    FC3.Interior.Pattern = 0
                Else
                    FC3.Interior.Pattern = 1
                    FC3.Interior.Color = SpreadsheetGear.Color.FromArgb(255, T_Back31.SelectedColor.R, T_Back31.SelectedColor.G, T_Back31.SelectedColor.B)
                End If
            End If
            Finally
                ' Released in Finally, so an exception partway through still unlocks the workbook
                ' set. Any conditions added before the failure stay on the range.
                EW.WorkbookSet.ReleaseLock()
            End Try
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
        ' The window closes even after an error, once the message box has been dismissed.
        W.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Closes without touching the workbook, so none of the row edits are applied.
        W.Close()
    End Sub

    ''' <summary>
    ''' Setting each type index to 0 only changes the dialog, and each row's type handler fires to
    ''' redo its layout. Nothing is written until OK, where the delete runs and no rows are added,
    ''' leaving the range with no conditions.
    ''' </summary>
    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        C_Type1.SelectedIndex = 0
        C_Type2.SelectedIndex = 0
        C_Type3.SelectedIndex = 0
    End Sub
End Class
