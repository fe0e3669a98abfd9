' Edits the row height or column width of the current selection in the SpreadsheetGear workbook
' EW, then closes the host window W. Loaded pre-fills T_Size from the selected entire rows or
' columns. OK range-checks the value, then either applies it or auto-fits. Every access to the
' workbook happens between GetLock and ReleaseLock on its WorkbookSet, and each exit path releases
' the lock. Pressing Enter in T_Size runs the same OK logic.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Partial Public Class ChildSize
    Public W As C1.WPF.C1Window
    Public EW As SpreadsheetGear.IWorkbook
    Private Sub DesignSize_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        RemoveHandler Me.Loaded, AddressOf DesignSize_Loaded
        '填充对话框
        EW.WorkbookSet.GetLock()
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.IsEntireRows = True Then
            T_Size.Value = EW.ActiveWorksheet.WindowInfo.RangeSelection.EntireRow.RowHeight
        End If
        ' When the selection counts as both entire rows and entire columns, this check runs
        ' second, so the column width wins.
        If EW.ActiveWorksheet.WindowInfo.RangeSelection.IsEntireColumns = True Then
            T_Size.Value = EW.ActiveWorksheet.WindowInfo.RangeSelection.EntireColumn.ColumnWidth
        End If
        EW.WorkbookSet.ReleaseLock()
        T_Size.Focus()
    End Sub
    Private Sub OkButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OkButton.Click
        '设置行高或列宽
        Try
            EW.WorkbookSet.GetLock()
            If EW.ActiveWorksheet.WindowInfo.RangeSelection.IsEntireRows = True Then
                ' Row heights outside 0-409 are rejected. For example, 500 shows the message,
                ' releases the lock and leaves the dialog open.
                If T_Size.Value > 409 OrElse T_Size.Value < 0 Then
                    C1.WPF.C1MessageBox.Show("行高范围为0-409！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                    If EW.WorkbookSet.HasLock Then
                        EW.WorkbookSet.ReleaseLock()
                    End If
                    Exit Sub
                End If
            End If
            If EW.ActiveWorksheet.WindowInfo.RangeSelection.IsEntireColumns = True Then
                ' Column widths outside 0-255 are rejected in the same way.
                If T_Size.Value > 255 OrElse T_Size.Value < 0 Then
                    C1.WPF.C1MessageBox.Show("列宽范围为0-255！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                    If EW.WorkbookSet.HasLock Then
                        EW.WorkbookSet.ReleaseLock()
                    End If
                    Exit Sub
                End If
            End If
            If EW.ActiveWorksheet.WindowInfo.RangeSelection.IsEntireRows = True Then
                ' When IsAuto is ticked, T_Size is ignored and the rows are auto-fitted instead.
                ' The value still had to pass the range check above.
                If Not IsAuto.IsChecked = True Then
                    EW.ActiveWorksheet.WindowInfo.RangeSelection.EntireRow.RowHeight = T_Size.Value
                Else
                    EW.ActiveWorksheet.WindowInfo.RangeSelection.EntireRow.Rows.AutoFit()
                End If
            End If
            If EW.ActiveWorksheet.WindowInfo.RangeSelection.IsEntireColumns = True Then
                If Not IsAuto.IsChecked = True Then
                    EW.ActiveWorksheet.WindowInfo.RangeSelection.EntireColumn.ColumnWidth = T_Size.Value
                Else
                    EW.ActiveWorksheet.WindowInfo.RangeSelection.EntireColumn.Columns.AutoFit()
                End If
            End If
            EW.WorkbookSet.ReleaseLock()
            W.Close()
        Catch ex As Exception
            If EW.WorkbookSet.HasLock Then
                EW.WorkbookSet.ReleaseLock()
            End If
        End Try
    End Sub
    Private Sub T_Size_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles T_Size.KeyDown
        If e.Key = Key.Enter Then
            ' Enter reuses the OK handler, passing OkButton as the sender along with new event
            ' args.
            Call OkButton_Click(OkButton, New RoutedEventArgs)
        End If
    End Sub
End Class
