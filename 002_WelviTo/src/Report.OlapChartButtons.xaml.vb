' Supports the Report page: a bar of tag radio buttons read from the report's table definition,
' guards for deleting a report record's details, the OLAP and chart toolbar buttons, Excel export
' of a grid, and saving a dragged panel width. Database work goes through the shared CmdB command,
' which is reset with ClearCmdB and then given its text, command type and execute type before
' Execute. Views are found as the first child of GridQY (data, chart or OLAP view) and GridGT (the
' template tree). Search conditions travel on a grid's Tag to the reload that follows.
Imports System.Data
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports C1.WPF.DataGrid
Imports C1.WPF.C1Chart
Imports C1.WPF
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports C1.WPF.DataGrid.Filters

Partial Public Class Report
    Inherits Page

    ''' <summary>
    ''' Builds the tag bar: a label, then one radio button for each "caption@value" entry in
    ''' CUSTOMTAG, with entries separated by "|". For example, "All@A|Mine@B" gives two buttons,
    ''' with "All" checked and SP.Tag = "A".
    ''' </summary>
    Private Sub LoadDataTag(ByVal RID As String, ByVal SP As C1WrapPanel, ByVal SC As SCDataView)
        Dim TB As New TextBlock
        Dim BT As RadioButton

        ' Clearing first means a repeated call replaces the buttons instead of adding to them.
        SP.Children.Clear()
        TB.Text = " " + CStr(Application.Current.Resources("C_Report073"))
        TB.HorizontalAlignment = Windows.HorizontalAlignment.Center
        TB.VerticalAlignment = Windows.VerticalAlignment.Center
        TB.Foreground = Application.Current.Resources("Foreground1")
        SP.Children.Add(TB)

        ClearCmdB()
        ' Single quotes in RID are doubled so the value stays inside the SQL literal.
        CmdB.CommandText = "SELECT CUSTOMTAG FROM SYS_TABLE WHERE RID='" & Replace(RID, "'", "''") & "' AND TABLETYPE=1"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CmdResult As DbCommandExecuteResult = CmdB.Execute

        If CmdResult.ErrMsg = "" Then
            If CmdResult.ReaderResult.Rows.Count > 0 Then
                ' Only the first matching row is read.
                Dim CustomTag As String = CmdResult.ReaderResult.Rows(0)(0)
                If CustomTag <> "" Then
                    Dim Tags() As String = Split(CustomTag, "|")
                    ' The loop is 1-based so that i = 1 marks the first entry; an entry without
                    ' "@" is skipped, and if the first entry is skipped then no button starts
                    ' checked.
                    For i As Integer = 1 To Tags.Length
                        Dim Item() As String = Split(Tags(i - 1), "@")
                        If Item.Length > 1 Then
                            BT = New RadioButton
                            BT.Height = 22
                            BT.VerticalAlignment = Windows.VerticalAlignment.Center
                            BT.Foreground = Application.Current.Resources("Foreground1")
                            BT.ClickMode = ClickMode.Press
                            BT.Margin = New Thickness(2, 5, 2, 0)
                            BT.Content = Item(0)
                            BT.Tag = Item(1)
                            If i = 1 Then
                                ' The first button is checked before its handler is attached, so
                                ' this initial selection does not call ExecTag or rebuild the
                                ' view.
                                BT.IsChecked = True
                                SP.Tag = Item(1)
                            End If
                            ' The lambda captures SP and RID for this panel; sender is the button
                            ' that became checked.
                            AddHandler BT.Checked, Sub(sender As Object, e As RoutedEventArgs) ExecTag(sender, SP, RID)
                            SP.Children.Add(BT)
                        End If
                    Next
                End If
            End If
            CmdResult.ReaderResult = Nothing
            CmdResult = Nothing
            GC.Collect()
        Else
            ' On a query error the method leaves here, so the panel's visibility is not changed.
            C1MessageBox.Show(CmdResult.ErrMsg, KBModule.MsgT3 + "E3045")
            Exit Sub
        End If

        ' The label is always one child, so a count above 1 means at least one button was added;
        ' the panel is never hidden here.
        If SP.Children.Count > 1 Then
            SP.Visibility = Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' The checked button's value becomes the panel's Tag before BuildingSQLView runs, so the panel
    ''' always carries the current choice; a button without a Tag does nothing.
    ''' </summary>
    Private Sub ExecTag(ByVal HY As RadioButton, ByVal SP As C1WrapPanel, ByVal RID As String)
        If HY.Tag Is Nothing = False Then
            SP.Tag = HY.Tag
            BuildingSQLView(RID, "", "")
        End If
    End Sub

    '删除报表明细
    Private Sub DelDetails(sender As Object, e As MouseButtonEventArgs)
        ' This assumes that GridQY's first child is an SCDataView and GridGT's first child is an
        ' SCTreeView.
        Dim SC As SCDataView = GridQY.Children.Item(0)
        Dim TV As C1TreeView = DirectCast(GridGT.Children.Item(0), SCTreeView).TreeGroup

        ' Only a click in the first column is acted on.
        If DirectCast(sender, C1DataGrid).CurrentColumn.Index = 0 Then
            ' The checks run in order, and the first one that fails shows a warning and stops:
            ' edit right, a selected template that is not of type "G", a selected record,
            ' ownership, workflow, then lock.
            If SC.B_Edit.IsEnabled = False Then
                C1MessageBox.Show("没有删除明细权限！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            If TV.SelectedItem Is Nothing Then
                C1MessageBox.Show("请选择需要删除明细的模板！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf GetTreeType(TV) = "G" Then
                C1MessageBox.Show("选择的不是模板，不能修改报表！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            If SC.DataView.SelectedItem Is Nothing Then
                C1MessageBox.Show("请选择需要修改的报表！", KBModule.MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf SC.DataView.SelectedItem.GetType().ToString = "System.String" Then
                C1MessageBox.Show("请选择需要修改的报表！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim RID = GetTreeID(TV)
            Dim FID = SC.DataView.SelectedItem.item("ID").ToString
            ' EditPur 0 refuses every record, 1 requires the record's CDID to equal the user's
            ' department, and 2 requires its CUID to equal the user; any other value passes this
            ' check.
            If EditPur = 0 Then
                C1MessageBox.Show("没有删除选中记录明细的权限！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf EditPur = 1 And SC.DataView.SelectedItem.item("CDID") <> KBModule.UserDeptID Then
                C1MessageBox.Show("没有删除选中记录明细的权限！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf EditPur = 2 And SC.DataView.SelectedItem.item("CUID") <> KBModule.UUID Then
                C1MessageBox.Show("没有删除选中记录明细的权限！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf SC.DataView.SelectedItem.item("WFID") Is Nothing = False AndAlso SC.DataView.SelectedItem.item("WFID") <> "" Then
                C1MessageBox.Show("流转中的记录不能删除,需要【待办任务】中办理！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf SC.DataView.Columns.Contains("[锁]") = True AndAlso SC.DataView.SelectedItem.Item("锁") IsNot Nothing AndAlso SC.DataView.SelectedItem.Item("锁").ToString = "锁定" Then
                C1MessageBox.Show("已经锁定不能删除！", KBModule.MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If

    End Sub

    Private Sub T_OLapList_SelectedItemChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Object))
    End Sub
    Private Sub T_OLapChart_SelectedIndexChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Integer))
    End Sub

    Private Sub B_Save_Click(sender As Object, e As RoutedEventArgs)
    End Sub
    Private Sub B_OlapDel_Click(sender As Object, e As RoutedEventArgs)
        Dim Msg As String = Application.Current.Resources("C_Report068")
    End Sub

    Private Sub B_Update_Click(sender As Object, e As RoutedEventArgs)
        ' Reloads both the OLAP settings and its data for the selected tree node.
        Dim TV As C1TreeView = DirectCast(GridGT.Children.Item(0), SCTreeView).TreeGroup
        GetOLAPProperty(GetTreeID(TV))
        GetOLAPSource(GetTreeID(TV))
    End Sub
    Private Sub B_Zero_Click(sender As Object, e As RoutedEventArgs)
    End Sub
    Private Sub B_Olap_Click(sender As Object, e As RoutedEventArgs)
        OLAPAnalysis()
    End Sub

    Private Sub B_Out_Click(sender As Object, e As RoutedEventArgs)
        OutputGrid(OLAPG)
    End Sub
    Private Sub B_Plan_Click(sender As Object, e As RoutedEventArgs)
    End Sub
    Private Sub B_OlapSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim RID As String = GetTreeID(DirectCast(GridGT.Children.Item(0), SCTreeView).TreeGroup)
        ' The search callback stores the chosen conditions T on the grid's Tag and then reloads
        ' the OLAP data for the same report.
        OpenSearch(2, OLAPG.ItemsSource, OLAPG.Columns, Sub(T)
                                                            OLAPG.Tag = T
                                                            GetOLAPSource(RID)
                                                        End Sub)
    End Sub
    ''' <summary>
    ''' The OLAP view's data grid (LoadOlapView builds it into SCOlapView); its Tag keeps the search
    ''' conditions.
    ''' </summary>
    Private OLAPG As C1DataGrid

    Private Sub B_ChartRefresh_Click()
        LoadChartData(GetTreeID(DirectCast(GridGT.Children.Item(0), SCTreeView).TreeGroup))
    End Sub

    Private Sub B_ChartOutput_Click()
        OutputGrid(DirectCast(GridQY.Children.Item(0), SCChartView).CC3)
    End Sub

    Private Sub B_ChartSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim CV As SCChartView = GridQY.Children.Item(0)
        Dim RID As String = GetTreeID(DirectCast(GridGT.Children.Item(0), SCTreeView).TreeGroup)
        ' Same pattern for the chart's grid CC3: the conditions go on CC3.Tag, then the chart data
        ' is reloaded.
        OpenSearch(2, CV.CC3.ItemsSource, CV.CC3.Columns, Sub(T)
                                                              CV.CC3.Tag = T
                                                              LoadChartData(RID)
                                                          End Sub)
    End Sub

    Private Sub B_ChartDesign_Click()
        EditTemp()
    End Sub

    ''' <summary>
    ''' A field name dropped on a chart (text naming a column of its data) charts the data by that
    ''' field: the data, grouped by it, takes the chart's place.
    ''' </summary>
    Private Sub CC1_DragDrop(source As Object, e As DragDropEventArgs)
        ' This assumes that GridQY currently holds an SCChartView; drops that carry no text are
        ' ignored.
        Dim CV As SCChartView = GridQY.Children.Item(0)
        If Not e.Data.GetDataPresent(DataFormats.Text) Then Exit Sub
        ' The column is matched by exact header text, and the first match wins.
        Dim Col As C1.WPF.DataGrid.DataGridColumn = CV.CC3.Columns.FirstOrDefault(Function(C) C.Header.ToString = e.Data.GetData(DataFormats.Text).ToString)
        If Col Is Nothing Then Exit Sub
        CV.CC3.GroupBy(Col)
        CV.CC3.Visibility = Visibility.Visible
    End Sub

    '导出
    ' The grid's rows, under its column headers, to the Excel file the user names.
    Private Sub OutputGrid(ByVal G As C1DataGrid)
        ' When the grid has no data source, the method returns before any dialog appears.
        If G.ItemsSource Is Nothing Then Exit Sub
        Dim F As New Microsoft.Win32.SaveFileDialog
        F.DefaultExt = "xlsx"
        ' FilterIndex is 1-based, so 1 means .xls and 2 means .xlsx; the Excel format chosen when
        ' saving depends on this order.
        F.Filter = CStr(Application.Current.Resources("C_Output022")) + "(*.xls)|*.xls|" + CStr(Application.Current.Resources("C_Output023")) + "(*.xlsx)|*.xlsx"
        If F.ShowDialog() <> True Then Exit Sub
        Try
            Dim WB As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbookSet(Globalization.CultureInfo.CurrentCulture).Workbooks.Add()
            Dim Cells As SpreadsheetGear.IRange = WB.Worksheets(0).Cells
            ' Row 0 holds the headers; data rows start at row 1, because R is incremented before
            ' each row is written.
            Dim R As Integer = 0
            For C As Integer = 0 To G.Columns.Count - 1
                Cells(0, C).Value = G.Columns(C).Header.ToString
            Next
            For Each Item As Object In G.ItemsSource
                R += 1
                For C As Integer = 0 To G.Columns.Count - 1
                    ' Values are fetched from each item by header text, so every header must be a
                    ' key of the row item; a DBNull value becomes an empty cell.
                    Dim V As Object = Item(G.Columns(C).Header.ToString)
                    Cells(R, C).Value = If(IsDBNull(V), Nothing, V)
                Next
            Next
            ' For example, FilterIndex 1 writes the Excel8 (.xls) format, and any other index
            ' writes OpenXML (.xlsx).
            IO.File.WriteAllBytes(F.FileName, WB.SaveToMemory(If(F.FilterIndex = 1, SpreadsheetGear.FileFormat.Excel8, SpreadsheetGear.FileFormat.OpenXMLWorkbook)))
            C1MessageBox.Show(Application.Current.Resources("C_Output018"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Catch ex As Exception
            ' A failure at any stage, from building the workbook to writing the file, is reported
            ' with code E3035.
            C1MessageBox.Show(ex.Message, MsgT3 + "E3035", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    '改变表格宽度
    Private Sub SP2_DragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs) Handles SP2.DragCompleted
        ClearCmdB()
        Dim CmdResult As DbCommandExecuteResult
        ' VerID 1, 2 and 4 keep a single TREEWIDTH per user; the other versions keep per-module
        ' entries in ModuleWidth, in the form "MGID,width|".
        If VerID = 1 OrElse VerID = 2 OrElse VerID = 4 Then
            CmdB.CommandText = "UPDATE SYS_USER SET TREEWIDTH = " + SP3.Width.ToString + " Where UUID='" & Replace(KBModule.UUID, "'", "''") & "'"
        Else
            ' For example, with ModuleWidth "M1,200|M2,300|", MGID "M2" and width 250, InStr finds
            ' "M2" and the next "|", tmp is "M2,300", and the string becomes "M1,200|M2,250|". If
            ' MGID is absent, "M2,250|" is appended instead.
            Dim iBegin As Integer = InStr(KBModule.ModuleWidth, MGID)
            If iBegin > 0 Then
                Dim iEnd As Integer = InStr(iBegin, KBModule.ModuleWidth, "|")
                Dim tmp As String = Mid(KBModule.ModuleWidth, iBegin, iEnd - iBegin)
                KBModule.ModuleWidth = Replace(KBModule.ModuleWidth, tmp, MGID + "," + SP3.Width.ToString)
            Else
                KBModule.ModuleWidth += MGID + "," + SP3.Width.ToString + "|"
            End If
            CmdB.CommandText = "UPDATE SYS_USER SET MODULEWIDTH = '" + Replace(KBModule.ModuleWidth, "'", "''") + "' WHERE UUID='" & Replace(KBModule.UUID, "'", "''") & "'"
        End If
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdResult = CmdB.Execute

        ' ModuleWidth has already been changed in memory, so a failed update leaves the in-memory
        ' value ahead of the database.
        If CmdResult.ErrMsg <> "" Then
            C1MessageBox.Show(CmdResult.ErrMsg, KBModule.MsgT3 + "E3023", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub


End Class
