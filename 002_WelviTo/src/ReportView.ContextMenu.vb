Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls

Imports C1.WPF
Imports C1.WPF.Data.DataView

Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls

Imports System.Collections.ObjectModel
Partial Public Class ReportView
    Inherits UserControl

    Public ID As String
    Public FDID As String
    Public AUID As String
    Dim Workbook As IWorkbook
    Dim Range As IRange
    Dim Cells As IRange

    Dim IsProtect As Boolean
    Dim ChangeList As Collection
    Dim NextUID As String
    Friend WithEvents ExcelView As WorkbookView
    Private Sub UpdateNodeLock(LockType As String)
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET ISLOCK='" & LockType & "',LUID='" & UUID & "' WHERE ID='" & FDID & "'"
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Execute()
    End Sub

    Private Function ReplaceLxtj(FW As String) As String
        Dim RE As String = FW
        Dim D As DataTable = Ds.Tables("SYS_TABLEFIELD")
        For I = 1 To D.Rows.Count
            RE = Replace(RE, D.Rows(I - 1)("TABLEFIELDALIAS"), D.Rows(I - 1)("TABLEFIELDNAME"))
        Next
        Return RE
    End Function
    Dim RRID, PID As String

    Private Sub SetUserTree(TVI As C1.WPF.C1TreeViewItem, D As DataTable, U As DataTable)
        Try
            Dim I As Integer = 0
            Dim II As Integer = 0
            Dim Item1 As C1.WPF.C1TreeViewItem
            Dim Item2 As C1.WPF.C1TreeViewItem
            Dim Ch As CheckBox
            Dim DID As String
            Dim TS = (From row As DataRow In D.Rows Where row.Item("PID").ToString = TVI.Tag)
            For I = 1 To TS.Count
                Item1 = New C1.WPF.C1TreeViewItem
                Ch = New CheckBox
                DID = TS(I - 1).Item("DID").ToString
                Item1.Tag = DID
                Item1.Header = TS(I - 1).Item("DEPTNAME").ToString
                Item1.IsExpanded = TVI.IsExpanded
                TVI.Items.Add(Item1)
                SetUserTree(Item1, D, U)
                Dim UR = (From uRow As DataRow In U.Rows Where uRow.Item("DID").ToString = DID)
                For II = 1 To UR.Count
                    Item2 = New C1.WPF.C1TreeViewItem
                    Ch = New CheckBox
                    Ch.Content = UR(II - 1).Item("USERNAME").ToString
                    Item2.Tag = UR(II - 1).Item("UUID").ToString
                    Item2.Header = Ch
                    Item1.Items.Add(Item2)
                Next II
            Next I
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E2079")
        End Try
    End Sub
    ''' <summary>
    ''' Closed handler of the 指定 chooser (ChildField) that CreateNextNode opens: after OK, the
    ''' ticked users go on to ExecNextNode with the node's parts the chooser carries.
    ''' </summary>
    Private Sub ChildUserClose(sender As Object, e As EventArgs)
        Dim Rf As ChildField = CType(sender, C1Window).Content
        If Not Rf.IsOK Then Exit Sub
        NextUID = ""
        For Each TVI As C1.WPF.C1TreeViewItem In Rf.TreeField.Items
            UserTreeClose(TVI)
        Next
        If NextUID <> "" Then ExecNextNode(NextUID, Rf.Nodes, Rf.NodeProperty, Rf.DP, Rf.ID, Rf.FDID)
    End Sub
    Private Sub UserTreeClose(TVI As C1.WPF.C1TreeViewItem)
        Dim II As Integer = 0
        For II = 1 To TVI.Items.Count
            If TVI.Items.Item(II - 1).Header.GetType().ToString = "System.Windows.Controls.CheckBox" Then
                If CType(TVI.Items.Item(II - 1).Header, CheckBox).IsChecked Then
                    NextUID = NextUID + TVI.Items.Item(II - 1).Tag + ","
                End If
            Else
                UserTreeClose(TVI.Items.Item(II - 1))
            End If
        Next II
    End Sub
#Region "获取下一节点相关资料"
    Private Sub NodeStatus()
        ClearCmdB()
        If AUID = "" Then
            CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=1,TUID='" & UUID & "' WHERE ID='" & FDID & "'"
        Else
            CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=1,TUID='" & AUID & "',AUID='" & UUID & "',AUNAME='" & Replace(UserName, "'", "''") & "' WHERE ID='" & FDID & "'"
        End If
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Execute()
    End Sub
    Private Function GetStartUID() As String
        ClearCmdB()
        CmdB.CommandText = "SELECT TUID FROM SYS_FLOWDETAIL WHERE RRID='" & ID & "' AND (PID='起始' OR TRANSFERDATA<>'')"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim DBER As DbCommandExecuteResult = CmdB.Execute
        If DBER.ErrMsg = "" Then
            If DBER.ReaderResult.Rows.Count > 0 Then
                Return DBER.ReaderResult.Rows(0).Item("TUID").ToString
            End If
        Else
            C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2068")
        End If
        Return ""
    End Function
    Private Function GetDeptUID(DeptID As String) As String
        Dim RSports As String = ""
        ClearCmdB()
        CmdB.CommandText = "SELECT UUID FROM SYS_USER WHERE DID IN(" & DeptID & ") AND ISENABLE='1'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim DBER As DbCommandExecuteResult = CmdB.Execute
        If DBER.ErrMsg = "" Then
            For I = 1 To DBER.ReaderResult.Rows.Count
                RSports = RSports & DBER.ReaderResult.Rows(I - 1).Item("UUID").ToString & ","
            Next
            If RSports.Length > 0 Then
                RSports = Left(RSports, RSports.Length - 1)
            End If
        Else
            C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2069")
        End If
        Return RSports
    End Function
    Private Function GetFieldUID(FieldID As String) As String
        Dim Ua() As String
        Dim RSports As String = ""
        Dim UserList As String = ""
        Dim W As String = ""
        Ua = Split(FieldID, ",")
        ExcelView.GetLock()
        For I = 1 To Ua.Length
            W = Ua(I - 1)
            ' The node names its fields by FIELDNAME, the workbook name of their cells.
            Dim R = (From row As DataRow In Ds.Tables("SYS_TABLEFIELD").Rows Where row.Item("FIELDNAME").ToString = W)
            If R.Count > 0 Then
                If R(0).Item("TABLETYPE") = 1 Then
                    If Range(W).Cells(0, 0).Value IsNot Nothing Then
                        UserList = UserList & "'" & Replace(Range(W).Cells(0, 0).Value.ToString, "'", "''") & "',"
                    End If
                Else
                    For II = 1 To Range(W).RowCount
                        If Range(W).Cells(II - 1, 0).Value IsNot Nothing Then
                            UserList = UserList & "'" & Replace(Range(W).Cells(II - 1, 0).Value.ToString, "'", "''") & "',"
                        End If
                    Next II
                End If
            End If
        Next I
        ExcelView.ReleaseLock()
        If UserList.Length > 0 Then
            UserList = Left(UserList, UserList.Length - 1)
            ClearCmdB()
            CmdB.CommandText = "SELECT UUID FROM SYS_USER WHERE USERNAME IN(" & UserList & ") AND ISENABLE='1'"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim DBER As DbCommandExecuteResult = CmdB.Execute
            If DBER.ErrMsg = "" Then
                For I = 1 To DBER.ReaderResult.Rows.Count
                    RSports = RSports & DBER.ReaderResult.Rows(I - 1).Item("UUID").ToString & ","
                Next
                If RSports.Length > 0 Then
                    RSports = Left(RSports, RSports.Length - 1)
                End If
            Else
                C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2070")
            End If
        End If
        Return RSports
    End Function
    Private Function GetUsersUID(UGID As String) As String
        Dim RSports As String = ""
        ClearCmdB()
        CmdB.CommandText = "SELECT UUID FROM SYS_USER WHERE UUID IN (SELECT UUID FROM SYS_USERS_LINK WHERE UGID IN (" & UGID & ")) AND ISENABLE='1'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim DBER As DbCommandExecuteResult = CmdB.Execute
        If DBER.ErrMsg = "" Then
            For I = 1 To DBER.ReaderResult.Rows.Count
                RSports = RSports & DBER.ReaderResult.Rows(I - 1).Item("UUID").ToString & ","
            Next
            If RSports.Length > 0 Then
                RSports = Left(RSports, RSports.Length - 1)
            End If
        Else
            C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2069")
        End If
        Return RSports
    End Function
    Private Function GetCodeUID(TSQL As String) As String
        Dim RSports As String = ""
        If TSQL.Trim <> "" Then
            SQL = GetVar(TSQL)
            SQL = GetVar(SQL, "#报表ID", "'" & ID & "'")
            ClearCmdB()
            CmdB.CommandText = "SELECT DISTINCT UUID FROM SYS_USER WHERE (USERNAME IN (" & SQL & ") OR UUID IN (" & SQL & ")) AND ISENABLE='1'"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim DBER As DbCommandExecuteResult = CmdB.Execute
            If DBER.ErrMsg = "" Then
                For I = 1 To DBER.ReaderResult.Rows.Count
                    RSports = RSports & DBER.ReaderResult.Rows(I - 1).Item("UUID").ToString & ","
                Next
                If RSports.Length > 0 Then
                    RSports = Left(RSports, RSports.Length - 1)
                End If
            Else
                C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2110")
            End If
        End If
        Return RSports
    End Function
#End Region

#Region "右键菜单功能"
    Private Sub CopyItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExcelCopyItem.Click
        On Error Resume Next
        ExcelView.GetLock()
        ExcelView.Copy()
        ExcelView.ReleaseLock()
    End Sub

    Private Sub PasteItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExcelPasteItem.Click
        On Error Resume Next
        ExcelView.GetLock()
        ExcelView.Paste()
        ExcelView.ReleaseLock()
    End Sub
    Private Sub PasteValue_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExcelPasteValue.Click
        On Error Resume Next
        ExcelView.GetLock()
        ExcelView.PasteSpecial(PasteType.Values, PasteOperation.None, False, False)
        ExcelView.ReleaseLock()
    End Sub
    Private Sub ExcelMergeItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExcelMergeItem.Click
        On Error Resume Next
        ExcelView.GetLock()
        If ExcelView.ShapeSelection Is Nothing Then
            If ExcelView.RangeSelection.MergeCells Then
                ExcelView.RangeSelection.MergeCells = False
            Else
                ExcelView.RangeSelection.MergeCells = True
            End If
        End If
        ExcelView.ReleaseLock()
    End Sub
    Private Sub ExcelClearItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExcelClearItem.Click
        On Error Resume Next
        ExcelView.GetLock()
        If ExcelView.ShapeSelection Is Nothing Then
            ExcelView.RangeSelection.ClearContents()
        Else
            ExcelView.ShapeSelection.Delete()
        End If
        ExcelView.ReleaseLock()
    End Sub
    Private Sub ExcelUpItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExcelUpItem.Click
        '上插一行
        ExcelView.GetLock()
        Dim WS, WR As IRange

        WR = Workbook.ActiveWorksheet.Range

        Dim DT As DataTable = Ds.Tables("SYS_TABLE")
        Dim TableName As String = ""
        Dim S1ink As New Collection
        Dim S2ink As New Collection
        Dim Add, Top As Boolean
        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        If IsProtect Then ProtectExcel(False, ExcelView.ActiveWorkbook)

        For I = 1 To DT.Rows.Count
            If DT.Rows(I - 1)("TABLETYPE") = 2 Then
                TableName = DT.Rows(I - 1)("TABLENAME").ToString
                For II = 1 To Workbook.Names.Count
                    If S1ink.Contains(Workbook.Names(II - 1).Name) = False Then
                        S1ink.Add(Workbook.Names(II - 1).RefersTo, Workbook.Names(II - 1).Name)
                        S2ink.Add(Workbook.Names(II - 1).Name, Workbook.Names(II - 1).Name)
                    End If
                Next
                If ExcelView.RangeSelection.Intersect(Range(TableName)) IsNot Nothing Then
                    If ExcelView.RangeSelection.Row = Range(TableName).Row Then
                        Top = True
                    End If
                    Add = True
                    Exit For
                End If
            End If
        Next
        If Add = False Then
            C1MessageBox.Show(Application.Current.Resources("C_Add064"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        Else
            If Top Then
                C1MessageBox.Show(Application.Current.Resources("C_Add065"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Else
                WS = ExcelView.RangeSelection.EntireRow
                Dim TS As Integer = ExcelView.RangeSelection.RowCount
                '执行上插空行操作
                UnMerge(True, Workbook, MaList)
                UnMergeField(ExcelView.ActiveWorkbook, MbList)
                ExcelView.RangeSelection.EntireRow.Offset(-1, 0).Insert(InsertShiftDirection.Down)
                WS.Offset(TS, 0).Copy(ExcelView.RangeSelection.EntireRow.Offset(-1, 0), PasteType.All, PasteOperation.None, False, False)
                WS.EntireRow.Offset(TS, 0).Delete()
                UnMerge(False, Workbook, MaList)
                MergeField(ExcelView.ActiveWorkbook, MbList)
                For I = 1 To S1ink.Count
                    Workbook.Names.Add(S2ink.Item(I), S1ink.Item(I))
                Next
                ResetPic(TableName)
                ExcelView.RangeSelection.Offset(-1, 0).Select()
            End If
            ExcelView.ActiveWorkbookSet.Calculate()
        End If

        '执行变动格判断
        CopyOcx()
        If IsProtect Then ProtectExcel(True, ExcelView.ActiveWorkbook)
        AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        ExcelView.ReleaseLock()

        S1ink = Nothing
        S2ink = Nothing
    End Sub
    Private Sub ExcelDownItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExcelDownItem.Click
        '下插一行
        ExcelView.GetLock()
        Dim WS, WR As IRange

        WR = Workbook.ActiveWorksheet.Range

        Dim DT As DataTable = Ds.Tables("SYS_TABLE")
        Dim TableName As String = ""
        Dim S1ink As New Collection
        Dim S2ink As New Collection
        Dim Add, Bottom As Boolean
        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        If IsProtect Then ProtectExcel(False, ExcelView.ActiveWorkbook)

        For I = 1 To DT.Rows.Count
            If DT.Rows(I - 1)("TABLETYPE") = 2 Then
                TableName = DT.Rows(I - 1)("TABLENAME").ToString
                For II = 1 To Workbook.Names.Count
                    If S1ink.Contains(Workbook.Names(II - 1).Name) = False Then
                        S1ink.Add(Workbook.Names(II - 1).RefersTo, Workbook.Names(II - 1).Name)
                        S2ink.Add(Workbook.Names(II - 1).Name, Workbook.Names(II - 1).Name)
                    End If
                Next
                If ExcelView.RangeSelection.Intersect(Range(TableName)) IsNot Nothing Then
                    If ExcelView.RangeSelection.Row = Range(TableName).Row + Range(TableName).RowCount - 1 Then
                        Bottom = True
                    End If
                    Add = True
                    Exit For
                End If
            End If
        Next
        If Add = False Then
            C1MessageBox.Show(Application.Current.Resources("C_Add062"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        Else
            If Bottom Then
                C1MessageBox.Show(Application.Current.Resources("C_Add063"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Else
                WS = ExcelView.RangeSelection.EntireRow
                Dim TS As Integer = ExcelView.RangeSelection.RowCount
                '执行下插空行操作
                UnMerge(True, Workbook, MaList)
                UnMergeField(ExcelView.ActiveWorkbook, MbList)
                ExcelView.RangeSelection.EntireRow.Offset(TS + 1, 0).Insert(InsertShiftDirection.Down)
                WS.Offset(0, 0).Copy(ExcelView.RangeSelection.EntireRow.Offset(TS + 1, 0), PasteType.All, PasteOperation.None, False, False)
                WS.EntireRow.Delete()
                UnMerge(False, Workbook, MaList)
                MergeField(ExcelView.ActiveWorkbook, MbList)
                For I = 1 To S1ink.Count
                    ExcelView.ActiveWorkbook.Names.Add(S2ink.Item(I), S1ink.Item(I))
                Next
                ResetPic(TableName)
                ExcelView.RangeSelection.Offset(1, 0).Select()
            End If
            ExcelView.ActiveWorkbookSet.Calculate()
        End If

        '执行变动格判断
        CopyOcx()
        If IsProtect Then ProtectExcel(True, ExcelView.ActiveWorkbook)
        AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        ExcelView.ReleaseLock()

        S1ink = Nothing
        S2ink = Nothing
    End Sub

#End Region
    Private Sub ExeChange(C As Collection)
        Dim UnRepeat As New Collection
        For I = 1 To C.Count
            If UnRepeat.Contains(C(I)) = False Then
                UnRepeat.Add(C(I), C(I))
            End If
        Next
        ChangeList.Clear()
        If UnRepeat.Count <> 0 Then
            For I = 1 To UnRepeat.Count
                '执行公式
                ExeFormula(1, 3, UnRepeat(I).ToString, "")
            Next
        End If
    End Sub

End Class
