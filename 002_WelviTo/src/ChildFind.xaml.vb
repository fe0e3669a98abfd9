' Find-and-replace dialog over the active sheet of a SpreadsheetGear workbook. EW must be set
' before B_Fild loads, because loading captures the sheet's range. Each find searches that range
' starting from the current selection. The found cell is kept in C so that replace can rewrite it.
' All workbook access is wrapped in the workbook set's lock.
Imports SpreadsheetGear
Imports C1.WPF

Partial Public Class ChildFind
    Inherits System.Windows.Controls.UserControl
    Public W As C1Window
    Public EW As SpreadsheetGear.IWorkbook
    Dim Range As SpreadsheetGear.IRange
    ''' <summary>
    ''' Last found cell, or Nothing after a failed find, in which case replace only shows C_Find018.
    ''' </summary>
    Dim C As SpreadsheetGear.IRange
    Sub New()
        InitializeComponent()
    End Sub

    Private Sub B_Fild_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Fild.Click

        Dim lkIn As FindLookIn
        Dim sear As SearchOrder
        Dim lk As SpreadsheetGear.LookAt
        ' Index 0 of each list picks whole-cell, formulas and by-rows; any other index picks the
        ' alternative.
        If LookAt.SelectedIndex = 0 Then
            lk = SpreadsheetGear.LookAt.Whole
        Else
            lk = SpreadsheetGear.LookAt.Part
        End If
        If LookIn.SelectedIndex = 0 Then
            lkIn = FindLookIn.Formulas
        Else
            lkIn = FindLookIn.Values
        End If
        If Search.SelectedIndex = 0 Then
            sear = SearchOrder.ByRows
        Else
            sear = SearchOrder.ByColumns
        End If
        EW.WorkbookSet.GetLock()
        Try
        ' Searching begins after the current selection and moves forward, and the IsMatch box sets
        ' case matching.
        C = Range.Find(T_Fild.Text, EW.ActiveWorksheet.WindowInfo.RangeSelection, lkIn, lk, sear, SearchDirection.Next, IsMatch.IsChecked.Value)
        If C IsNot Nothing Then
            C.Select()
        Else
            C1MessageBox.Show(CType(Application.Current.Resources("C_Find016"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End If
        Finally
        EW.WorkbookSet.ReleaseLock()
        End Try
    End Sub

    Private Sub B_Fild_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Fild.Loaded
        EW.WorkbookSet.GetLock()
        Range = EW.ActiveWorksheet.Range
        EW.WorkbookSet.ReleaseLock()
    End Sub

    Private Sub B_Replace_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_Replace.Click
        Try
            If C IsNot Nothing Then
                EW.WorkbookSet.GetLock()
                ' Only the first occurrence in the cell's displayed text changes. For example,
                ' "aAa" with find "a" and replace "b" becomes "bAa".
                C.Value = Replace(C.Text, T_Fild.Text, T_Replace.Text, 1, 1, If(IsMatch.IsChecked.Value, CompareMethod.Binary, CompareMethod.Text))
                EW.WorkbookSet.ReleaseLock()
            Else
                C1MessageBox.Show(CType(Application.Current.Resources("C_Find018"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            ' If the assignment throws, the lock is released here, and a locked-cell error is
            ' recognised by its message text.
            EW.WorkbookSet.ReleaseLock()
            If InStr(ex.Message, "Operation is not valid on locked cells.", CompareMethod.Text) > 0 Then
                C1MessageBox.Show(CType(Application.Current.Resources("C_Find017"), String), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Else
                C1MessageBox.Show(ex.Message, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
        End Try
    End Sub

End Class
