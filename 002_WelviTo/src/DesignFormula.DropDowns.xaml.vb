' Handles events for the formula designer: focusing a drop-down inside a grid cell selects that
' cell's row, and a check box inside a drop-down decides whether the drop-down stays open. The
' close button asks for confirmation while a formula is still being edited, and double clicks on
' all three trees go to one shared handler.
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Windows
Imports System.Windows.Input
Imports WPF = System.Windows.Controls

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    Private Sub HX_FieldListDD_GotFocus(sender As Object, e As RoutedEventArgs)
        ' The sender must be a C1DropDown whose direct parent is a grid cell presenter, or the
        ' cast throws; the presenter's Row.Index is the row to select.
        Dim DdBj003 = DirectCast(DirectCast(sender, C1DropDown).Parent, DataGridCellPresenter)
        ' Selection moves only when the row differs from the current selection, so refocusing a
        ' drop-down on the selected row leaves the selection as is.
        If HX_FieldList.SelectedIndex <> DdBj003.Row.Index Then HX_FieldList.SelectedIndex = DdBj003.Row.Index
    End Sub
    Private Sub ListGridDD_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim DdBj003 = DirectCast(DirectCast(sender, C1DropDown).Parent, DataGridCellPresenter)
        ' GIX2 is updated together with the selection, so refocusing a drop-down on the same row
        ' does nothing.
        If GIX2 <> DdBj003.Row.Index Then
            GIX2 = DdBj003.Row.Index
            ListGrid.SelectedIndex = DdBj003.Row.Index
        End If
    End Sub

    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        Dim DdC = DirectCast(sender, WPF.CheckBox)
        ' The check box must sit in a StackPanel directly inside the C1DropDown.
        Dim DdBj = DirectCast(DirectCast(DirectCast(sender, WPF.CheckBox).Parent, WPF.StackPanel).Parent, C1DropDown)
        ' Checking keeps the drop-down open and sets Tag to True; unchecking restores auto close
        ' and clears Tag.
        If DdC.IsChecked = True Then
            DdBj.AutoClose = False
            DdBj.Tag = True
        Else
            DdBj.AutoClose = True
            DdBj.Tag = Nothing
        End If
    End Sub

    Private Sub B_Close_Click(sender As Object, e As RoutedEventArgs) Handles B_Close.Click
        ' This caption on B_Edit marks unsaved edit mode; the dialog returns at once, and gl
        ' handles the answer.
        If B_Edit.Content = "取消" Then
            C1MessageBox.Show("公式在编辑状态，没有保存，是否继续关闭？", KBModule.MsgT2, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Information, AddressOf gl)
        Else
            W.Close()
        End If
    End Sub
    ''' <summary>
    ''' The answer to the close question: Yes closes without saving; No and Cancel keep editing.
    ''' </summary>
    Private Sub gl(ByVal Result As MessageBoxResult)
        If Result = MessageBoxResult.Yes Then W.Close()
    End Sub


    Private Sub TreeTable_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TreeTable.MouseDoubleClick
        ' The tree itself is passed on as the sender.
        Presenter_MouseLeftButtonDown(sender)
    End Sub
    Private Sub TreeLocal_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TreeLocal.MouseDoubleClick
        Presenter_MouseLeftButtonDown(sender)
    End Sub
    Private Sub TreeOther_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TreeOther.MouseDoubleClick
        Presenter_MouseLeftButtonDown(sender)
    End Sub

End Class
