Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF
Imports C1.WPF.Toolbar
Imports C1.WPF.Extended
Imports Newtonsoft.Json.Linq
Imports C1.WPF.BarCode
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls
Imports WelviTo.BLL
Imports WelviTo.Utility
Imports System.IO
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear.Shapes
Imports Microsoft.Win32

Partial Public Class DesignView
    Inherits Page

    ''' <summary>
    ''' Read from the URI Report's EditTemp navigates to: /Design/DesignView.xaml?RID=…&amp;Type=0&amp;ID=0&amp;GID=….
    ''' RID keys the SYS_TEMPLATE row whose workbook is designed; GID is the report page's group,
    ''' given back to it on close. EditTemp passes Type and ID as 0.
    ''' </summary>
    Dim RID As String = "", Type As String = "", ID As String = "", GID As String = ""
    ''' <summary>
    ''' The workbook as bytes before each change made from this page (UndoList) and before each
    ''' undo (RedoList); the last item is the newest.
    ''' </summary>
    Dim UndoList, RedoList As New List(Of Byte())

    Private Sub DesignView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Loaded fires again when the page re-enters the visual tree; the template is read once.
        RemoveHandler Me.Loaded, AddressOf DesignView_Loaded
        If NavigationService IsNot Nothing AndAlso NavigationService.Source IsNot Nothing Then
            Dim Q As String = NavigationService.Source.OriginalString
            ' Each name=value pair after "?"; the path itself has no "=" and is skipped.
            For Each P As String In Split(Mid(Q, InStr(Q, "?") + 1), "&")
                Dim V() As String = Split(P, "=", 2)
                If V.Length = 2 Then
                    Select Case UCase(V(0))
                        Case "RID" : RID = V(1)
                        Case "TYPE" : Type = V(1)
                        Case "ID" : ID = V(1)
                        Case "GID" : GID = V(1)
                    End Select
                End If
            Next
        End If
        ' The same fonts ChildShape offers; Tag is the font name written to the cells.
        For Each F As String In {"宋体", "黑体", "楷体", "微软雅黑", "Arial"}
            C_Font.Items.Add(New C1ComboBoxItem With {.Content = F, .Tag = F})
        Next
        For Each Z As Integer In {50, 75, 100, 125, 150, 200}
            C_Zoom.Items.Add(New C1ComboBoxItem With {.Content = Z & "%", .Tag = Z})
        Next
        LoadTemp()
    End Sub

    ''' <summary>
    ''' Puts the template's stored workbook (SYS_TEMPLATE.FILES) in the view. A template without a
    ''' file yet keeps the empty workbook the view starts with.
    ''' </summary>
    Private Sub LoadTemp()
        Dim Err As String = ""
        Dim Temp As DataTable = ReadTemp(Err, "SELECT FILES FROM SYS_TEMPLATE WHERE RID=@RID")
        If Temp Is Nothing Then
            C1MessageBox.Show(Err, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        ElseIf Temp.Rows.Count > 0 Then
            Dim Files As Object = Temp.Rows(0)("FILES")
            If Files IsNot Nothing AndAlso Not IsDBNull(Files) Then
                Try
                    SetBook(CType(Files, Byte()))
                Catch ex As Exception
                    C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End Try
            End If
        End If
        Temp = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Shows the workbook read from Bytes in place of the view's workbook, which is closed.
    ''' </summary>
    Private Sub SetBook(ByVal Bytes() As Byte)
        ExcelView.GetLock()
        Try
            Dim Old As IWorkbook = ExcelView.ActiveWorkbook
            ExcelView.ActiveWorkbook = ExcelView.ActiveWorkbookSet.Workbooks.OpenFromMemory(Bytes)
            Old.Close()
        Finally
            ExcelView.ReleaseLock()
        End Try
    End Sub

    Private Sub B_Save_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Save.Click
        C1MessageBox.Show("是否保存当前模板？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(A)
                                                                                                If A = MessageBoxResult.Yes Then SaveTemp(1)
                                                                                            End Sub)
    End Sub

    ''' <summary>
    ''' Writes the workbook back to SYS_TEMPLATE.FILES as .xls bytes, as the other template writers
    ''' do. Mode 1 stays on the page, 2 returns to the report page and 3 opens the test form; 2 and
    ''' 3 only after the update succeeded.
    ''' </summary>
    Private Sub SaveTemp(ByVal Mode As Integer)
        Dim Files() As Byte
        Try
            ExcelView.EndEdit()
            ExcelView.GetLock()
            Files = ExcelView.ActiveWorkbook.SaveToMemory(FileFormat.Excel8)
            ExcelView.ReleaseLock()
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End Try
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_TEMPLATE SET FILES=@FILES WHERE RID=@RID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Parameters.Clear()
        CmdB.Parameters.AddWithValue("@FILES", Files)
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim Result As DbCommandExecuteResult = CmdB.Execute
        If Result.ErrMsg = "" Then
            If Mode = 1 Then
                C1MessageBox.Show("保存模板完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            ElseIf Mode = 2 Then
                GoReport()
            ElseIf Mode = 3 Then
                TestTemp()
            End If
        Else
            C1MessageBox.Show(Result.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub B_Close_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Close.Click
        ' Yes saves and then leaves, No leaves without saving, Cancel stays.
        C1MessageBox.Show("是否保存后进行关闭？", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, Sub(A)
                                                                                                 If A = MessageBoxResult.Yes Then
                                                                                                     SaveTemp(2)
                                                                                                 ElseIf A = MessageBoxResult.No Then
                                                                                                     GoReport()
                                                                                                 End If
                                                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Back to the report page, rooted at the group it came from (as a module tab opens it).
    ''' </summary>
    Private Sub GoReport()
        Dim P As New Report
        P.MGID = GID
        NavigationService.Navigate(P)
    End Sub

    Private Sub B_Test_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Test.Click
        ' The form is read from the database, so unsaved changes are only tested after a save.
        C1MessageBox.Show("是否保存后进行测试？", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, Sub(A)
                                                                                                 If A = MessageBoxResult.Yes Then
                                                                                                     SaveTemp(3)
                                                                                                 ElseIf A = MessageBoxResult.No Then
                                                                                                     TestTemp()
                                                                                                 End If
                                                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Opens the template as a new form in a window, in test mode: ReportView then saves nothing
    ''' and closes without asking.
    ''' </summary>
    Private Sub TestTemp()
        Dim MTB As New C1Window
        Dim RV As New ReportView
        MTB.Style = Application.Current.Resources("C1WindowStyle")
        RV.TYPE = "1"
        RV.RID = RID
        RV.JM = "1"
        RV.Test = True
        RV.B_Close.Visibility = Visibility.Collapsed
        RV.W = MTB
        ' {width, height, maximize, name}; a size of 0 (not set) leaves the window to its content.
        Dim WH() As String = GetWindowWH(RID)
        If Val(WH(0)) > 0 Then MTB.Width = Val(WH(0))
        If Val(WH(1)) > 0 Then MTB.Height = Val(WH(1))
        MTB.Header = "测试" & If(WH.Length > 3, "-" & WH(3), "")
        MTB.Content = RV
        MTB.CenterOnScreen()
        AddHandler MTB.WindowStateChanged, AddressOf WindowStateChanged
        AddHandler MTB.Closed, AddressOf MTBClosed
        MTB.Show()
    End Sub

    Private Sub B_Print_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Print.Click
        ExcelView.Print(True)
    End Sub

    Private Sub B_PrintPreview_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_PrintPreview.Click
        ExcelView.PrintPreview()
    End Sub

    ''' <summary>
    ''' Replaces the design with a workbook read from a file (undoable).
    ''' </summary>
    Private Sub B_Input_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Input.Click
        Dim OpenFile As New OpenFileDialog
        OpenFile.Filter = "Excel2003文件(*.xls)|*.xls|Excel2007文件(*.xlsx)|*.xlsx|Excel2007启用宏文件(*.xlsm)|*.xlsm"
        OpenFile.Multiselect = False
        If OpenFile.ShowDialog() = True Then
            Try
                Dim Bytes() As Byte = StreamToBytes(OpenFile.OpenFile)
                Snap()
                SetBook(Bytes)
            Catch ex As Exception
                C1MessageBox.Show(CType(Application.Current.Resources("C_Output027"), String), MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the design to a file, in the format of the chosen filter.
    ''' </summary>
    Private Sub B_Output_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Output.Click
        Dim ExcelFile As New SaveFileDialog()
        ExcelFile.DefaultExt = "xls"
        ExcelFile.Filter = CType(Application.Current.Resources("C_Output022"), String) + "(*.xls)|*.xls|" + CType(Application.Current.Resources("C_Output023"), String) + "(*.xlsx)|*.xlsx|" + CType(Application.Current.Resources("C_Output024"), String) + "(*.xlsm)|*.xlsm"
        If ExcelFile.ShowDialog() = True Then
            Dim ExcelData() As Byte
            Try
                ExcelView.GetLock()
                If ExcelFile.FilterIndex = 1 Then
                    ExcelData = ExcelView.ActiveWorkbook.SaveToMemory(FileFormat.Excel8)
                ElseIf ExcelFile.FilterIndex = 2 Then
                    ExcelData = ExcelView.ActiveWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbook)
                Else
                    ExcelData = ExcelView.ActiveWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbookMacroEnabled)
                End If
                ExcelView.ReleaseLock()
                Using S As Stream = ExcelFile.OpenFile()
                    S.Write(ExcelData, 0, ExcelData.Length)
                End Using
                C1MessageBox.Show(CType(Application.Current.Resources("C_Output018"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Catch ex As Exception
                If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
                C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            End Try
        End If
    End Sub

#Region "Dialogs"
    ''' <summary>
    ''' Shows Content in the modal window W under Header: fixed size, without maximize and
    ''' minimize buttons, as the program's other dialogs are shown.
    ''' </summary>
    Private Sub ShowChild(ByVal W As C1Window, ByVal Content As FrameworkElement, ByVal Header As String)
        W.Style = Application.Current.Resources("C1WindowStyle")
        W.Content = Content
        W.ShowMaximizeButton = False
        W.ShowMinimizeButton = False
        W.IsResizable = False
        W.Header = Header
        W.CenterOnScreen()
        W.ShowModal()
    End Sub

    Private Sub B_Page_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Page.Click
        Dim W As New C1Window, C As New ChildPage
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        Snap()
        ShowChild(W, C, "页面设置")
    End Sub

    Private Sub B_Property_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Property.Click
        ' The RID reaches the property dialog through the window Tag, as Report's tree menu does it.
        Dim W As New C1Window, C As New ChildProperty
        W.Tag = RID
        C.TempType = 1
        C.W = W
        ShowChild(W, C, CType(Application.Current.Resources("P_Report008"), String))
    End Sub

    Private Sub B_Manage_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Manage.Click
        ' ChildManage reads the RID from W.Tag and writes the tables' and fields' names into EW.
        ' Once it has stored, Undo goes back no further (as after StoreDesign).
        Dim W As New C1Window, C As New ChildManage
        W.Tag = RID
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        C.Width = 1129
        C.Height = 648
        Snap()
        AddHandler W.Closed, Sub() If C.Stored Then UndoList.Clear()
        ShowChild(W, C, "表和字段")
    End Sub

    Private Sub B_Formula_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Formula.Click
        ' Tag is the template's RID; an empty FID lists all of its formulas.
        Dim W As New C1Window, C As New DesignFormula
        C.Tag = RID
        C.FID = ""
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        ShowChild(W, C, "表间公式")
    End Sub

    Private Sub B_Extend_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Extend.Click
        Dim W As New C1Window, C As New ChildExtend
        C.Tag = RID
        C.W = W
        ShowChild(W, C, "扩展功能")
    End Sub

    ''' <summary>
    ''' The template's workflow: its newest SYS_WORKFLOW row (WFID empty when it has none yet).
    ''' </summary>
    Private Sub B_Workflow_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Workflow.Click
        Dim WFID As String = "", Err As String = ""
        Dim Flows As DataTable = ReadTemp(Err, "SELECT WFID FROM SYS_WORKFLOW WHERE RID=@RID ORDER BY ID DESC")
        If Flows Is Nothing Then
            C1MessageBox.Show(Err, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        If Flows.Rows.Count > 0 Then WFID = Flows.Rows(0)("WFID") & ""
        Dim W As New C1Window, C As New ChildWorkFlow
        C.RID = RID
        C.WFID = WFID
        C.TP = 0
        C.W = W
        W.Width = 960
        W.Height = 600
        ShowChild(W, C, "工作流")
    End Sub

    Private Sub B_Cell_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Cell.Click, ExcelCellItem.Click
        Dim W As New C1Window, C As New ChildCells
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        Snap()
        ShowChild(W, C, "设置单元格格式")
    End Sub

    Private Sub B_Find_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Find.Click
        Dim W As New C1Window, C As New ChildFind
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        C.Width = 360
        C.Height = 235
        Snap()
        ShowChild(W, C, CStr(Application.Current.Resources("P_Add016")))
    End Sub

    Private Sub B_Image_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Image.Click
        ' A picture double-clicked in the library is placed at the selection of EW's active sheet.
        Dim W As New C1Window, C As New ChildImage
        C.w = W
        C.EW = ExcelView.ActiveWorkbook
        C.Width = 300
        C.Height = 360
        Snap()
        ShowChild(W, C, "图片库")
    End Sub

    Private Sub B_Shape_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Shape.Click
        Dim W As New C1Window, C As New ChildShapes
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        Snap()
        ShowChild(W, C, "插入图形")
    End Sub

    Private Sub B_HYSize_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_HYSize.Click, SizeRowColumsItem.Click
        ' ChildSize sets the row height of whole selected rows or the width of whole selected columns.
        Dim W As New C1Window, C As New ChildSize
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        Snap()
        ShowChild(W, C, "行高和列宽")
    End Sub

    Private Sub B_Verify_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Verify.Click
        Dim W As New C1Window, C As New ChildVerify
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        Snap()
        ShowChild(W, C, "数据有效性")
    End Sub

    Private Sub B_Format_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Format.Click
        Dim W As New C1Window, C As New ChildCondition
        C.W = W
        C.EW = ExcelView.ActiveWorkbook
        Snap()
        ShowChild(W, C, "条件格式")
    End Sub

    ''' <summary>
    ''' The properties of the selected control or shape.
    ''' </summary>
    Private Sub B_Control_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Control.Click
        Dim S As IShape = SelShape()
        If S Is Nothing Then
            C1MessageBox.Show("请先选择控件！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim W As New C1Window, C As New ChildShape
        C.W = W
        C.SP = S
        C.EW = ExcelView.ActiveWorkbook
        Snap()
        ShowChild(W, C, "控件属性")
    End Sub

    ''' <summary>
    ''' Paste special: ChildPaste's choices are Excel's, in its order (paste: all, formulas,
    ''' values, formats, comments, validation, all except borders, column widths, formulas and
    ''' number formats, values and number formats; operation: none, add, subtract, multiply,
    ''' divide; skip blanks; transpose). OK sets W.Tag to True; the paste follows the close.
    ''' </summary>
    Private Sub ExcelSelectPasteItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExcelSelectPasteItem.Click
        Dim W As New C1Window, C As New ChildPaste
        C.W = W
        AddHandler W.Closed, Sub()
                                 If Not TypeOf W.Tag Is Boolean OrElse Not W.Tag Then Exit Sub
                                 Dim PT() As PasteType = {PasteType.All, PasteType.Formulas, PasteType.Values, PasteType.Formats, PasteType.Comments, PasteType.Validation, PasteType.AllExceptBorders, PasteType.ColumnWidths, PasteType.FormulasAndNumberFormats, PasteType.ValuesAndNumberFormats}
                                 Dim PO() As PasteOperation = {PasteOperation.None, PasteOperation.Add, PasteOperation.Subtract, PasteOperation.Multiply, PasteOperation.Divide}
                                 Dim A As Integer = Array.FindIndex({C.RA1, C.RA2, C.RA3, C.RA4, C.RA5, C.RA6, C.RA7, C.RA8, C.RA9, C.RA10}, Function(R) R.IsChecked.GetValueOrDefault)
                                 Dim B As Integer = Array.FindIndex({C.RB1, C.RB2, C.RB3, C.RB4, C.RB5}, Function(R) R.IsChecked.GetValueOrDefault)
                                 Snap()
                                 ExcelView.PasteSpecial(PT(Math.Max(A, 0)), PO(Math.Max(B, 0)), C.CB1.IsChecked.GetValueOrDefault, C.CB2.IsChecked.GetValueOrDefault)
                             End Sub
        ShowChild(W, C, "选择性粘贴")
    End Sub
#End Region

#Region "Cell actions"
    ''' <summary>
    ''' Keeps the workbook for Undo (at most 20 steps back) and empties Redo.
    ''' </summary>
    Private Sub Snap()
        ExcelView.GetLock()
        Try
            UndoList.Add(ExcelView.ActiveWorkbook.SaveToMemory(FileFormat.Excel8))
        Finally
            ExcelView.ReleaseLock()
        End Try
        If UndoList.Count > 20 Then UndoList.RemoveAt(0)
        RedoList.Clear()
    End Sub

    ''' <summary>
    ''' Shows the newest workbook of Back and keeps the current one in Forward.
    ''' </summary>
    Private Sub StepBook(ByVal Back As List(Of Byte()), ByVal Forward As List(Of Byte()))
        If Back.Count = 0 Then Exit Sub
        Try
            ExcelView.GetLock()
            Forward.Add(ExcelView.ActiveWorkbook.SaveToMemory(FileFormat.Excel8))
            ExcelView.ReleaseLock()
            SetBook(Back(Back.Count - 1))
            Back.RemoveAt(Back.Count - 1)
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub B_Undo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Undo.Click
        StepBook(UndoList, RedoList)
    End Sub

    Private Sub B_Redo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Redo.Click
        StepBook(RedoList, UndoList)
    End Sub

    ''' <summary>
    ''' Runs one change on the selection under the workbook lock, after keeping the workbook for
    ''' Undo.
    ''' </summary>
    Private Sub CellAction(ByVal Change As Action(Of IRange))
        Try
            Snap()
            ExcelView.GetLock()
            Change(ExcelView.RangeSelection)
            ExcelView.ReleaseLock()
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub B_Cut_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Cut.Click, ExcelCutItem.Click
        ExcelView.Cut()
    End Sub

    Private Sub B_Copy_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Copy.Click, ExcelCopyItem.Click
        ExcelView.Copy()
    End Sub

    Private Sub B_Paste_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Paste.Click, ExcelPasteItem.Click
        Snap()
        ExcelView.Paste()
    End Sub

    Private Sub B_Bold_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Bold.Click
        CellAction(Sub(R) R.Font.Bold = Not R.Font.Bold)
    End Sub

    Private Sub B_Italic_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Italic.Click
        CellAction(Sub(R) R.Font.Italic = Not R.Font.Italic)
    End Sub

    Private Sub B_Uline_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Uline.Click
        CellAction(Sub(R) R.Font.Underline = If(R.Font.Underline = UnderlineStyle.None, UnderlineStyle.Single, UnderlineStyle.None))
    End Sub

    Private Sub B_Left_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Left.Click
        CellAction(Sub(R) R.HorizontalAlignment = HAlign.Left)
    End Sub

    Private Sub B_Center_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Center.Click
        CellAction(Sub(R) R.HorizontalAlignment = HAlign.Center)
    End Sub

    Private Sub B_Right_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Right.Click
        CellAction(Sub(R) R.HorizontalAlignment = HAlign.Right)
    End Sub

    Private Sub B_Up_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Up.Click
        CellAction(Sub(R) R.VerticalAlignment = VAlign.Top)
    End Sub

    Private Sub B_Cente_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Cente.Click
        CellAction(Sub(R) R.VerticalAlignment = VAlign.Center)
    End Sub

    Private Sub B_Down_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Down.Click
        CellAction(Sub(R) R.VerticalAlignment = VAlign.Bottom)
    End Sub

    Private Sub B_Wrap_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Wrap.Click
        CellAction(Sub(R) R.WrapText = Not R.WrapText)
    End Sub

    Private Sub B_Merge_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Merge.Click
        CellAction(Sub(R)
                       If R.MergeCells Then R.UnMerge() Else R.Merge()
                   End Sub)
    End Sub

    ''' <summary>
    ''' AutoSum: for one cell, the SUM of the numbers right above it; for a block, one SUM per
    ''' column in the row below it.
    ''' </summary>
    Private Sub B_Sum_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Sum.Click
        CellAction(Sub(R)
                       If R.RowCount = 1 AndAlso R.ColumnCount = 1 Then
                           Dim WS As IWorksheet = R.Worksheet
                           Dim R1 As Integer = R.Row
                           Do While R1 > 0 AndAlso WS.Cells(R1 - 1, R.Column).ValueType = SpreadsheetGear.ValueType.Number
                               R1 -= 1
                           Loop
                           If R1 < R.Row Then R.Formula = "=SUM(" & Replace(WS.Cells(R1, R.Column).Address & ":" & WS.Cells(R.Row - 1, R.Column).Address, "$", "") & ")"
                       Else
                           For C As Integer = 0 To R.ColumnCount - 1
                               R(R.RowCount, C).Formula = "=SUM(" & Replace(R(0, C).Address & ":" & R(R.RowCount - 1, C).Address, "$", "") & ")"
                           Next
                       End If
                   End Sub)
    End Sub

    Private Sub B_Freeze_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Freeze.Click
        ' Freezes the rows above and the columns left of the selection, or unfreezes.
        CellAction(Sub(R)
                       With R.Worksheet.WindowInfo
                           If .FreezePanes Then
                               .FreezePanes = False
                           Else
                               .SplitRows = R.Row
                               .SplitColumns = R.Column
                               .FreezePanes = True
                           End If
                       End With
                   End Sub)
    End Sub

    Private Sub B_Filter_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Filter.Click
        ' Puts a filter on the selection, or takes the sheet's filter off.
        CellAction(Sub(R)
                       If R.Worksheet.AutoFilterMode Then R.Worksheet.AutoFilter.Range.AutoFilter() Else R.AutoFilter()
                   End Sub)
    End Sub

    ''' <summary>
    ''' Asks for an address and links the selection to it.
    ''' </summary>
    Private Sub B_Hyperlink_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Hyperlink.Click
        Dim W As New C1Window, P As New Prompt
        P.W = W
        P.Type = 1
        P.BT = "超级链接地址："
        ExcelView.GetLock()
        If ExcelView.RangeSelection.Hyperlinks.Count > 0 Then P.NR = ExcelView.RangeSelection.Hyperlinks(0).Address
        ExcelView.ReleaseLock()
        AddHandler P.OKButton.Click, Sub()
                                         If P.T_NR.Text <> "" Then CellAction(Sub(R) R.Hyperlinks.Add(R, P.T_NR.Text))
                                         W.Close()
                                     End Sub
        ShowChild(W, P, "超级链接")
    End Sub

    ''' <summary>
    ''' Sets the given edges of the selection to Style and Weight; LineStyle.None removes them.
    ''' </summary>
    Private Sub SetBorders(ByVal Style As LineStyle, ByVal Weight As BorderWeight, ByVal ParamArray Edges() As BordersIndex)
        CellAction(Sub(R)
                       For Each B As BordersIndex In Edges
                           If Style <> LineStyle.None Then R.Borders(B).Weight = Weight
                           R.Borders(B).LineStyle = Style
                       Next
                   End Sub)
    End Sub

    Private Sub B_Line_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Line.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Thin, BordersIndex.EdgeLeft, BordersIndex.EdgeTop, BordersIndex.EdgeRight, BordersIndex.EdgeBottom, BordersIndex.InsideVertical, BordersIndex.InsideHorizontal)
    End Sub

    Private Sub B_NoLine_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_NoLine.Click
        SetBorders(LineStyle.None, BorderWeight.Thin, BordersIndex.EdgeLeft, BordersIndex.EdgeTop, BordersIndex.EdgeRight, BordersIndex.EdgeBottom, BordersIndex.InsideVertical, BordersIndex.InsideHorizontal)
    End Sub

    Private Sub B_UpLine_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_UpLine.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Thin, BordersIndex.EdgeTop)
    End Sub

    Private Sub B_DownLine_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_DownLine.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Thin, BordersIndex.EdgeBottom)
    End Sub

    Private Sub B_LeftLine_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_LeftLine.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Thin, BordersIndex.EdgeLeft)
    End Sub

    Private Sub B_RightLine_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_RightLine.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Thin, BordersIndex.EdgeRight)
    End Sub

    Private Sub B_HV_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_HV.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Thin, BordersIndex.InsideHorizontal, BordersIndex.InsideVertical)
    End Sub

    Private Sub B_TBLR_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_TBLR.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Thin, BordersIndex.EdgeTop, BordersIndex.EdgeBottom, BordersIndex.EdgeLeft, BordersIndex.EdgeRight)
    End Sub

    Private Sub B_DLine_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_DLine.Click
        SetBorders(LineStyle.Double, BorderWeight.Thick, BordersIndex.EdgeBottom)
    End Sub

    Private Sub B_BLine_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_BLine.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Medium, BordersIndex.EdgeBottom)
    End Sub

    Private Sub B_UDLine_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_UDLine.Click
        SetBorders(LineStyle.Continuous, BorderWeight.Thin, BordersIndex.EdgeTop, BordersIndex.EdgeBottom)
    End Sub

    Private Sub B_UDLines_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_UDLines.Click
        ' Top and thick bottom border.
        CellAction(Sub(R)
                       R.Borders(BordersIndex.EdgeTop).Weight = BorderWeight.Thin
                       R.Borders(BordersIndex.EdgeTop).LineStyle = LineStyle.Continuous
                       R.Borders(BordersIndex.EdgeBottom).Weight = BorderWeight.Medium
                       R.Borders(BordersIndex.EdgeBottom).LineStyle = LineStyle.Continuous
                   End Sub)
    End Sub

    Private Sub B_UDLRB_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_UDLRB.Click
        ' Thick box border.
        SetBorders(LineStyle.Continuous, BorderWeight.Medium, BordersIndex.EdgeTop, BordersIndex.EdgeBottom, BordersIndex.EdgeLeft, BordersIndex.EdgeRight)
    End Sub

    ''' <summary>
    ''' A picker's colour as a cell colour (the alpha is dropped).
    ''' </summary>
    Private Function CellColor(ByVal C As System.Windows.Media.Color) As SpreadsheetGear.Color
        Return SpreadsheetGear.Color.FromArgb(C.R, C.G, C.B)
    End Function

    Private Sub B_BackColor_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_BackColor.Click
        ' A transparent pick removes the fill.
        Dim C As System.Windows.Media.Color = B_BackColorList.SelectedColor
        CellAction(Sub(R)
                       If C.A = 0 Then R.Interior.Pattern = Pattern.None Else R.Interior.Color = CellColor(C)
                   End Sub)
    End Sub

    Private Sub B_BackColorList_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles B_BackColorList.SelectedColorChanged
        B_BackColor_Click(B_BackColor, New RoutedEventArgs)
    End Sub

    Private Sub B_FontColor_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_FontColor.Click
        Dim C As System.Windows.Media.Color = B_FontColorList.SelectedColor
        CellAction(Sub(R) R.Font.Color = CellColor(C))
    End Sub

    Private Sub B_FontColorList_SelectedColorChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of System.Windows.Media.Color)) Handles B_FontColorList.SelectedColorChanged
        B_FontColor_Click(B_FontColor, New RoutedEventArgs)
    End Sub

    Private Sub C_Font_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles C_Font.SelectedIndexChanged
        If C_Font.SelectedItem Is Nothing Then Exit Sub
        Dim F As String = CType(C_Font.SelectedItem, C1ComboBoxItem).Tag
        CellAction(Sub(R) R.Font.Name = F)
    End Sub

    Private Sub T_FontSize_ValueChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Double)) Handles T_FontSize.ValueChanged
        If T_FontSize.Value <= 0 Then Exit Sub
        Dim S As Double = T_FontSize.Value
        CellAction(Sub(R) R.Font.Size = S)
    End Sub

    Private Sub C_Zoom_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer)) Handles C_Zoom.SelectedIndexChanged
        ' The zoom is a view setting: it is not kept for Undo.
        If C_Zoom.SelectedItem Is Nothing Then Exit Sub
        ExcelView.GetLock()
        ExcelView.ActiveWorksheet.WindowInfo.Zoom = CType(C_Zoom.SelectedItem, C1ComboBoxItem).Tag
        ExcelView.ReleaseLock()
    End Sub
#End Region

#Region "Controls"
    ''' <summary>
    ''' The shape selected in the view or, when none is, the first one whose top-left cell lies in
    ''' the selected cells; Nothing if there is neither.
    ''' </summary>
    Private Function SelShape() As IShape
        ExcelView.GetLock()
        Try
            If ExcelView.ShapeSelection IsNot Nothing AndAlso ExcelView.ShapeSelection.Count > 0 Then Return ExcelView.ShapeSelection(0)
            For Each S As IShape In ExcelView.ActiveWorksheet.Shapes
                If S.TopLeftCell.Intersect(ExcelView.RangeSelection) IsNot Nothing Then Return S
            Next
            Return Nothing
        Finally
            ExcelView.ReleaseLock()
        End Try
    End Function

    ''' <summary>
    ''' Adds a form control of the given kind over the selected cells.
    ''' </summary>
    Private Sub AddControl(ByVal Kind As FormControlType)
        CellAction(Sub(R)
                       Dim X As Double = R.Worksheet.WindowInfo.ColumnToPoints(R.Column)
                       Dim Y As Double = R.Worksheet.WindowInfo.RowToPoints(R.Row)
                       R.Worksheet.Shapes.AddFormControl(Kind, X, Y, R.Width, R.Height)
                   End Sub)
    End Sub

    Private Sub B_Button_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Button.Click
        AddControl(FormControlType.Button)
    End Sub

    Private Sub B_CheckBox_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_CheckBox.Click
        AddControl(FormControlType.CheckBox)
    End Sub

    Private Sub B_Label_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Label.Click
        AddControl(FormControlType.Label)
    End Sub

    Private Sub B_TextBox_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_TextBox.Click
        CellAction(Sub(R)
                       Dim X As Double = R.Worksheet.WindowInfo.ColumnToPoints(R.Column)
                       Dim Y As Double = R.Worksheet.WindowInfo.RowToPoints(R.Row)
                       R.Worksheet.Shapes.AddTextBox(X, Y, R.Width, R.Height)
                   End Sub)
    End Sub

    Private Sub B_Delete_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles B_Delete.Click
        Dim S As IShape = SelShape()
        If S Is Nothing Then
            C1MessageBox.Show("请先选择要删除的控件！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        CellAction(Sub(R) S.Delete())
    End Sub
#End Region

End Class
