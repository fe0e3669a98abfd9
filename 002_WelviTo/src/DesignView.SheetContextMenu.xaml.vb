Imports C1.WPF
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports System.Data.Wpf.Sqlite

''' <summary>
''' The designer's remaining toolbar buttons and the sheet's context menu: settings, chart, input
''' method, functions, comments, rows and columns, the order of shapes, and sheets.
''' </summary>
Partial Public Class DesignView

    Private Sub B_Set_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Set.Click
        ' The template's settings dialog, entered from the designer (EnterPropety); the RID reaches
        ' it through the window Tag, as for B_Property.
        Dim W As New C1Window, C As New ChildProperty
        W.Tag = RID
        C.TempType = 1
        C.EnterPropety = True
        C.W = W
        ShowChild(W, C, "设置")
    End Sub

    Private Sub B_Chart_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Chart.Click
        ' A chart of the selected cells, placed right of them at Excel's default size.
        CellAction(Sub(R)
                       Dim WI As IWorksheetWindowInfo = R.Worksheet.WindowInfo
                       R.Worksheet.Shapes.AddChart(R, WI.ColumnToPoints(R.Column + R.ColumnCount), WI.RowToPoints(R.Row), 360, 216)
                   End Sub)
    End Sub

    Private Sub B_Ime_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Ime.Click
        ' Turns the input method (Chinese input) on or off for typing in the sheet.
        ExcelView.Focus()
        InputMethod.Current.ImeState = If(InputMethod.Current.ImeState = InputMethodState.On, InputMethodState.Off, InputMethodState.On)
    End Sub

    ''' <summary>
    ''' Asks for the function of the active cell (its formula, e.g. =SUM(A1:A5)) and writes it there.
    ''' </summary>
    Private Sub B_Func_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Func.Click
        Dim W As New C1Window, P As New Prompt
        P.W = W
        P.Type = 1
        P.BT = "函数（如 =SUM(A1:A5)）："
        ExcelView.GetLock()
        P.NR = If(ExcelView.RangeSelection(0, 0).HasFormula, ExcelView.RangeSelection(0, 0).Formula, "=")
        ExcelView.ReleaseLock()
        AddHandler P.OKButton.Click, Sub()
                                         Dim F As String = P.T_NR.Text.Trim
                                         W.Close()
                                         If F <> "" AndAlso F <> "=" Then CellAction(Sub(R) R(0, 0).Formula = F)
                                     End Sub
        ShowChild(W, P, "插入函数")
    End Sub

    ''' <summary>
    ''' Asks for the comment of the active cell; an empty text removes it.
    ''' </summary>
    Private Sub EditCommentItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles EditCommentItem.Click
        Dim W As New C1Window, P As New Prompt
        P.W = W
        P.Type = 1
        P.BT = "批注："
        ExcelView.GetLock()
        If ExcelView.RangeSelection.Comment IsNot Nothing Then P.NR = ExcelView.RangeSelection.Comment.Text
        ExcelView.ReleaseLock()
        AddHandler P.OKButton.Click, Sub()
                                         Dim T As String = P.T_NR.Text
                                         W.Close()
                                         CellAction(Sub(R)
                                                        If T = "" Then R(0, 0).ClearComments() Else R(0, 0).AddComment(T)
                                                    End Sub)
                                     End Sub
        ShowChild(W, P, "编辑批注")
    End Sub

    Private Sub DelCommentItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles DelCommentItem.Click
        CellAction(Sub(R) R.ClearComments())
    End Sub

#Region "Rows and columns"
    ' Whole columns selected act on those columns; any other selection on its rows.

    Private Sub InsertRowColumsItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles InsertRowColumsItem.Click
        CellAction(Sub(R)
                       If R.IsEntireColumns AndAlso Not R.IsEntireRows Then R.EntireColumn.Insert(InsertShiftDirection.Right) Else R.EntireRow.Insert(InsertShiftDirection.Down)
                   End Sub)
    End Sub

    Private Sub DelRowColumsItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles DelRowColumsItem.Click
        CellAction(Sub(R)
                       If R.IsEntireColumns AndAlso Not R.IsEntireRows Then R.EntireColumn.Delete() Else R.EntireRow.Delete()
                   End Sub)
    End Sub

    Private Sub HideRowColumsItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles HideRowColumsItem.Click
        CellAction(Sub(R)
                       If R.IsEntireColumns AndAlso Not R.IsEntireRows Then R.EntireColumn.Hidden = True Else R.EntireRow.Hidden = True
                   End Sub)
    End Sub

    Private Sub ShowRowColumsItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ShowRowColumsItem.Click
        ' Select across the hidden rows (or columns) to show them again.
        CellAction(Sub(R)
                       If R.IsEntireColumns AndAlso Not R.IsEntireRows Then R.EntireColumn.Hidden = False Else R.EntireRow.Hidden = False
                   End Sub)
    End Sub
#End Region

#Region "Shape order"
    ''' <summary>
    ''' Moves the selected control or shape (see SelShape) in front of or behind the others.
    ''' </summary>
    Private Sub ShapeOrder(ByVal Cmd As ZOrderCmd)
        Dim S As IShape = SelShape()
        If S Is Nothing Then
            C1MessageBox.Show("请先选择控件！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        CellAction(Sub(R) S.ZOrder(Cmd))
    End Sub

    Private Sub ShapeTop_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ShapeTop.Click
        ShapeOrder(ZOrderCmd.BringToFront)
    End Sub

    Private Sub ShapeUp_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ShapeUp.Click
        ShapeOrder(ZOrderCmd.BringForward)
    End Sub

    Private Sub ShepeDown_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ShepeDown.Click
        ShapeOrder(ZOrderCmd.SendBackward)
    End Sub

    Private Sub ShapeBottom_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ShapeBottom.Click
        ShapeOrder(ZOrderCmd.SendToBack)
    End Sub
#End Region

#Region "Sheets"
    Private Sub NewSheetItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles NewSheetItem.Click
        CellAction(Sub(R) R.Worksheet.Workbook.Worksheets.Add().Select())
    End Sub

    ''' <summary>
    ''' Deletes the active sheet; the last sheet, and a sheet holding cells of the template's tables
    ''' or fields, stay.
    ''' </summary>
    Private Sub DelSheetItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles DelSheetItem.Click
        Dim S As IWorksheet, Msg As String = ""
        ExcelView.GetLock()
        S = ExcelView.ActiveWorksheet
        If ExcelView.ActiveWorkbook.Worksheets.Count < 2 Then
            Msg = "工作簿至少要保留一个工作表！"
        ElseIf NameAt(S.Cells, "F_") IsNot Nothing OrElse NameAt(S.Cells, "T_") IsNot Nothing Then
            Msg = "工作表中有表或字段的别名，请先删除别名！"
        End If
        ExcelView.ReleaseLock()
        If Msg <> "" Then
            C1MessageBox.Show(Msg, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        C1MessageBox.Show("是否删除工作表[" + S.Name + "]？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(A)
                                                                                                                 If A <> MessageBoxResult.Yes Then Exit Sub
                                                                                                                 ' The view first moves to the sheet before it (after it, for the first sheet).
                                                                                                                 CellAction(Sub(R)
                                                                                                                                S.Workbook.Worksheets(If(S.Index > 0, S.Index - 1, 1)).Select()
                                                                                                                                S.Delete()
                                                                                                                            End Sub)
                                                                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Renames the active sheet. When it holds cells of the template's tables or fields, the sheet
    ''' they record (FIELDSHEET, TABLESHEET) follows and is stored with the workbook.
    ''' </summary>
    Private Sub RenameSheetItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles RenameSheetItem.Click
        Dim W As New C1Window, P As New Prompt, S As IWorksheet, Linked As Boolean
        ExcelView.GetLock()
        S = ExcelView.ActiveWorksheet
        Linked = NameAt(S.Cells, "F_") IsNot Nothing OrElse NameAt(S.Cells, "T_") IsNot Nothing
        ExcelView.ReleaseLock()
        P.W = W
        P.Type = 1
        P.BT = "工作表名称："
        P.NR = S.Name
        AddHandler P.OKButton.Click, Sub()
                                         Dim N As String = P.T_NR.Text.Trim, Old As String = S.Name, Why As String = ""
                                         If N = "" OrElse N = Old Then
                                             W.Close()
                                         ElseIf Not Linked Then
                                             W.Close()
                                             CellAction(Sub(R) S.Name = N)
                                         Else
                                             Why = StoreDesign(New List(Of TransactionItem) From {
                                                 Statement("UPDATE SYS_FIELD SET FIELDSHEET=@N WHERE FIELDSHEET=@O AND TID IN (SELECT TID FROM SYS_TABLE WHERE RID=@RID)", "@N", N, "@O", Old, "@RID", RID),
                                                 Statement("UPDATE SYS_TABLE SET TABLESHEET=@N WHERE TABLESHEET=@O AND RID=@RID", "@N", N, "@O", Old, "@RID", RID)}, Sub() S.Name = N)
                                             If Why = "" Then W.Close() Else C1MessageBox.Show(Why, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                         End If
                                     End Sub
        ShowChild(W, P, "重命名工作表")
    End Sub

    Private Sub MoveSheetItem1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MoveSheetItem1.Click
        CellAction(Sub(R)
                       Dim S As IWorksheet = R.Worksheet
                       If S.Index > 0 Then S.MoveBefore(S.Workbook.Worksheets(S.Index - 1))
                   End Sub)
    End Sub

    Private Sub MoveSheetItem2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MoveSheetItem2.Click
        CellAction(Sub(R)
                       Dim S As IWorksheet = R.Worksheet
                       If S.Index < S.Workbook.Worksheets.Count - 1 Then S.MoveAfter(S.Workbook.Worksheets(S.Index + 1))
                   End Sub)
    End Sub
#End Region

End Class
