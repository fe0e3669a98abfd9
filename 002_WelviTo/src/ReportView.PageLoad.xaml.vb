Imports System.Data.Wpf.Sqlite
Imports System.Data.SqlClient
Imports C1.WPF.Extended
Imports C1.C1Excel
Imports C1.WPF.C1Chart
Imports C1.WPF.FlexChart
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports C1.WPF.DataGrid
Imports System.Windows.Markup
Imports C1.WPF

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

#Region "页面加载"
    ''' <summary>
    ''' Builds the page from what LoadAllData read: the template's workbook and switches, the
    ''' workflow step, the toolbar, the record's values (TYPE 2 and 3), the editable cells and their
    ''' defaults, the sheet protection, the record lock (TYPE 2), the host window's close prompt and
    ''' the formulas that run on opening (add for TYPE 1, edit for TYPE 2, view for TYPE 3).
    ''' </summary>
    Private Sub LoadPage()
        Try
            If Ds.Tables("SYS_TEMPLATE").Rows.Count = 0 OrElse Not TypeOf Ds.Tables("SYS_TEMPLATE").Rows(0)("FILES") Is Byte() Then
                LoadPB.IsIndeterminate = False
                LoadJD.Text = "模板不存在或没有模板文件！"
                C1MessageBox.Show(LoadJD.Text, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim TR As DataRow = Ds.Tables("SYS_TEMPLATE").Rows(0)
            Dim F As Func(Of String, Boolean) = Function(N) Not IsDBNull(TR(N)) AndAlso CBool(TR(N))
            Dim T As Integer = Val(TYPE)
            '模板设置
            RName = TR("TEMPLATENAME").ToString
            OUTPUTSET = TR("OUTPUTSET").ToString
            MsgTip = TR("CLOSETIPS").ToString
            IsProtect = F("ISPROTECT") : IsFC = F("ISFC") : IsErrMsg = F("ISERRMSG")
            IsSaveMsg = F("ISSAVEMSG") : IsCloseSave = F("ISCLOSESAVE") : ISPrintVerify = F("ISPRINTVERIFY")
            IsEnterTab = F("ISENTERTAB") : IsPositionRecovery = F("ISPOSITIONRECOVERY") : IsHYNotMsg = F("ISHYNOTMSG")
            ' ISCLOSEMSG asks before closing; without it (and always in view mode) the form closes unasked.
            If Not F("ISCLOSEMSG") Then IsCloseMsg = True
            WindowW = Val(TR("WINDOWW").ToString) : WindowH = Val(TR("WINDOWH").ToString)
            '工作簿
            ExcelView.ActiveWorkbook = SpreadsheetGear.Factory.GetWorkbookSet(System.Globalization.CultureInfo.CurrentCulture).Workbooks.OpenFromMemory(CType(TR("FILES"), Byte()))
            Workbook = ExcelView.ActiveWorkbook
            Range = ExcelView.ActiveWorksheet.Range
            Cells = ExcelView.ActiveWorksheet.Cells
            ShowSwitches(TR)
            '图片、附件字段
            FileList.Clear() : ImgList.Clear() : RowList.Clear() : MbList.Clear()
            For Each FR As DataRow In Ds.Tables("SYS_TABLEFIELD").Rows
                Dim N As String = FR("FIELDNAME").ToString
                Select Case Val(FR("DATATYPEID").ToString)
                    Case 4, 7 '图片型、附件图片型
                        If Not ImgList.Contains(N) Then ImgList.Add(N, N)
                    Case 6 '附件型
                        If Not FileList.Contains(N) Then FileList.Add(N, N)
                End Select
            Next
            '流程：任务（FDID）或新建的流程表单
            FlowNodes = Nothing : FlowLinks = Nothing
            IsWF = F("ISFLOW") AndAlso (FDID <> "" OrElse T = 1) AndAlso LoadFlow()
            If Not IsWF Then WFID = "" '保存的记录不属于流程
            WFEF = If(IsWF, GetTaskFieldList("Edit"), "")
            '工具栏
            Dim V As Func(Of Boolean, Visibility) = Function(B) If(B, Visibility.Visible, Visibility.Collapsed)
            B_Print.Visibility = Visibility.Collapsed : B_PrintPreview.Visibility = Visibility.Collapsed : B_Outpt.Visibility = Visibility.Collapsed
            If Not SetPurview(F("ISHIDEPRINT"), F("ISHIDEPREVIEW"), F("ISHIDEOUT")) Then UR = True
            Dim Ed As Boolean = T <> 3 AndAlso Not UR
            StackPanel1.Visibility = V(Not F("ISHIDETOOL"))
            B_SaveSize.Visibility = V(Test) : B_DeBug.Visibility = V(Test)
            B_Save.Visibility = V(Ed AndAlso Not F("ISHIDESAVE"))
            B_SaveNew.Visibility = V(Ed AndAlso Not IsWF AndAlso Not F("ISHIDESAVENEW"))
            B_Submit.Visibility = V(Ed AndAlso IsWF AndAlso Not F("ISHIDESUBMIT"))
            B_Back.Visibility = V(Ed AndAlso IsWF AndAlso FDID <> "" AndAlso Not F("ISHIDEBACK"))
            B_Prog.Visibility = V(F("ISFLOW") AndAlso Not F("ISHIDEPROG"))
            B_Camera.Visibility = V(Ed AndAlso Not F("ISHIDECAMERA"))
            B_Pic.Visibility = V(Ed AndAlso Not F("ISHIDEPIC"))
            B_File.Visibility = V(Ed AndAlso Not F("ISHIDEUPLOAD"))
            B_InsertRow.Visibility = V(Ed AndAlso Not F("ISHIDEIR"))
            B_InsertRowS.Visibility = V(Ed AndAlso Not F("ISHIDEIRS"))
            B_DeleteRow.Visibility = V(Ed AndAlso Not F("ISHIDEDR"))
            B_Find.Visibility = V(Not F("ISHIDEFIND"))
            ' A form set into a page (SCE) without a window of its own has nothing to close.
            If JM = "1" AndAlso W Is Nothing Then B_Close.Visibility = Visibility.Collapsed
            If IsWF AndAlso FDID <> "" AndAlso T <> 3 Then NodeStatus()
            '数据
            MergeAlias()
            ' The editable cells first: EditArea marks a picture field's cells, where ViewData then
            ' puts the name of each stored picture's shape.
            If Ed Then EditArea()
            If (T = 2 OrElse T = 3) AndAlso ID <> "" Then
                If Not ViewData() Then LoadPB.IsIndeterminate = False : Exit Sub
                ' ViewData has closed the form when the record is gone (C_Add045).
                If TDID = "" AndAlso Ds.Tables("SYS_TABLE").Rows.Any(Function(Tb) CInt(Tb("TABLETYPE")) = 1 AndAlso Ds.Tables(Tb("TABLENAME").ToString).Rows.Count = 0) Then Exit Sub
            End If
            If TFV <> "" Then Transfer()
            If Ed Then DIMArea()
            CopyOcx()
            If IsProtect Then ProtectExcel(True, ExcelView.ActiveWorkbook)
            If T = 2 AndAlso Ed AndAlso Not Test AndAlso ID <> "" Then LockRecord()
            If W IsNot Nothing Then
                RemoveHandler W.Closing, AddressOf WindowClose
                AddHandler W.Closing, AddressOf WindowClose
            End If
            LoadPB.IsIndeterminate = False
            LoadJD.Text = ""
            If T = 1 OrElse T = 2 Then
                ExeFormula(1, T, "", "")
            ElseIf T = 3 Then
                ' The view formulas (trigger 5): extract, write and delete ones.
                If ExeFormula(1, 5, "", "") AndAlso ExeFormula(2, 5, "", "") Then ExeFormula(6, 5, "", "")
            End If
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
            LoadPB.IsIndeterminate = False
            LoadJD.Text = ex.Message
            C1MessageBox.Show(ex.Message, MsgT3 & "E2111", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The template's display switches (ChildProperty): gridlines, row and column headings and zero
    ''' values on every sheet; the workbook's scroll bars and sheet tabs, which ISLEFTTAB moves
    ''' from the bottom to the left side (IsTab, a button for each visible sheet); the colour of the
    ''' selection's frame (SELCOLOR "A,R,G,B", empty for the view's own); and the background
    ''' picture (BACKIMG) in BackImg, laid over the sheet without taking its clicks, with its
    ''' opacity (BACKOPA, 0 to 1 or a percentage) and fill (BACKFILL: 0 tiled, 1 stretched,
    ''' 2 scaled to fit, 3 as it is).
    ''' </summary>
    Private Sub ShowSwitches(ByVal TR As DataRow)
        Dim F As Func(Of String, Boolean) = Function(N) Not IsDBNull(TR(N)) AndAlso CBool(TR(N))
        Dim WI As SpreadsheetGear.IWorkbookWindowInfo = ExcelView.ActiveWorkbookWindowInfo
        Dim LT As Boolean = F("ISSHEET") AndAlso F("ISLEFTTAB")
        WI.DisplayWorkbookTabs = F("ISSHEET") AndAlso Not LT
        WI.DisplayHorizontalScrollBar = F("ISHSCROLLBAR") : WI.DisplayVerticalScrollBar = F("ISVSCROLLBAR")
        For Each WS As SpreadsheetGear.IWorksheet In Workbook.Worksheets
            WS.WindowInfo.DisplayGridlines = F("ISGRIDLINE") : WS.WindowInfo.DisplayHeadings = F("ISHEADING") : WS.WindowInfo.DisplayZeros = F("ISZERO")
        Next
        IsTab.Children.Clear()
        If LT Then
            IsTab.Orientation = Orientation.Vertical : IsTab.Width = 90
            IsTab.HorizontalAlignment = HorizontalAlignment.Left : IsTab.VerticalAlignment = VerticalAlignment.Top
            ExcelView.Margin = New Thickness(IsTab.Width, 0, 0, 0)
            For Each WS As SpreadsheetGear.IWorksheet In Workbook.Worksheets
                If WS.Visible <> SpreadsheetGear.SheetVisibility.Visible Then Continue For
                Dim B As New Button With {.Content = WS.Name, .Tag = WS}
                AddHandler B.Click, Sub(s As Object, a As RoutedEventArgs) ExcelView.ActiveSheet = CType(CType(s, Button).Tag, SpreadsheetGear.ISheet)
                IsTab.Children.Add(B)
            Next
        End If
        Dim C() As String = Split(Convert.ToString(TR("SELCOLOR")), ",")
        ExcelView.SelectionColor = If(C.Length = 4, Windows.Media.Color.FromArgb(CByte(Val(C(0))), CByte(Val(C(1))), CByte(Val(C(2))), CByte(Val(C(3)))), CType(Nothing, Windows.Media.Color?))
        BackImg.Source = Nothing
        Dim BI() As Byte = TryCast(TR("BACKIMG"), Byte())
        If BI Is Nothing OrElse BI.Length <= 1 Then Exit Sub
        Dim Bmp As New BitmapImage
        Bmp.BeginInit() : Bmp.StreamSource = New IO.MemoryStream(BI) : Bmp.EndInit()
        Dim Fill As Integer = Val(Convert.ToString(TR("BACKFILL")))
        If Fill = 0 Then
            ' Tiles over an area the size of the screen, shown from the top left as it is.
            Dim Tile As New ImageBrush(Bmp) With {.TileMode = TileMode.Tile, .ViewportUnits = BrushMappingMode.Absolute, .Viewport = New Rect(0, 0, Bmp.Width, Bmp.Height)}
            BackImg.Source = New DrawingImage(New GeometryDrawing(Tile, Nothing, New RectangleGeometry(New Rect(0, 0, SystemParameters.VirtualScreenWidth, SystemParameters.VirtualScreenHeight))))
            BackImg.HorizontalAlignment = HorizontalAlignment.Left : BackImg.VerticalAlignment = VerticalAlignment.Top
        Else
            BackImg.Source = Bmp
        End If
        BackImg.Stretch = If(Fill = 1, Stretch.Fill, If(Fill = 2, Stretch.Uniform, Stretch.None))
        Dim Op As Double = Val(Convert.ToString(TR("BACKOPA")))
        BackImg.Opacity = If(Op > 1, Op / 100, Op)
        BackImg.IsHitTestVisible = False
    End Sub

    ''' <summary>
    ''' The workflow step the form works on. For a task (FDID): its step (NID) in the workflow
    ''' version it runs on, its record (RRID) and the record it was passed from (TDID). For a new
    ''' record: the start step (the node whose own kind is 起始) of the template's workflow; the
    ''' template's WORKFLOW text becomes a new SYS_WORKFLOW version (WFID) when it differs (MD5)
    ''' from the latest (WorkFlowEntry.Version).
    ''' FlowNodes holds the step, FlowLinks the links leaving it. False when there is no workflow.
    ''' </summary>
    Private Function LoadFlow() As Boolean
        If FDID <> "" Then
            ClearCmdB()
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.CommandText = "SELECT D.WFID,D.NID,D.RRID,D.TRANSFERDATA,W.FW FROM SYS_FLOWDETAIL D LEFT JOIN SYS_WORKFLOW W ON W.WFID=D.WFID WHERE D.ID=@ID"
            CmdB.Parameters.AddWithValue("@ID", FDID)
            Dim R As DbCommandExecuteResult = CmdB.Execute()
            If R.ErrMsg <> "" Then
                C1MessageBox.Show(R.ErrMsg, MsgT3 & "E2112", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If
            Dim Row As DataRow = If(R.ReaderResult.Rows.Count > 0, R.ReaderResult.Rows(0), Nothing)
            If Row Is Nothing Then Return False
            WFID = Row("WFID").ToString : WNID = Row("NID").ToString
            RRID = Row("RRID").ToString : TDID = Row("TRANSFERDATA").ToString
            FlowText = Row("FW").ToString
        Else
            FlowText = Ds.Tables("SYS_TEMPLATE").Rows(0)("WORKFLOW").ToString
            Dim E As String = WorkFlowEntry.Version(RID, FlowText, WFID)
            If E <> "" Then
                C1MessageBox.Show(E, MsgT3 & "E2112", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If
            Dim S As WorkFlowEntry = WorkFlowEntry.StartNode(FlowText)
            If S Is Nothing Then Return False
            WNID = S.GetValue(1)
        End If
        If FlowText = "" Then Return False
        FlowNodes = GetNodeLink("ID=" & WNID & "▲").Where(Function(N) InStr(N, "Type=Node") > 0).ToList()
        FlowLinks = GetNodeLink("Src=" & WNID & "▲").ToList()
        Return True
    End Function

    ''' <summary>
    ''' Marks the open record as being edited (SYS_REPORT_LOCK, as InsertData does for a new one)
    ''' and starts the timer whose LockTimeTick keeps its LASTTIME fresh; UnLockRecord ends both.
    ''' </summary>
    Private Sub LockRecord()
        LockID = Guid.NewGuid().ToString()
        ClearCmdB()
        CmdB.CommandText = "INSERT INTO SYS_REPORT_LOCK(LID,RID,RRID,UUID,USERNAME,LOCKTIME,LASTTIME) VALUES(@LID,@RID,@RRID,@UUID,@USERNAME," & GetDateTimeFormat() & "," & GetDateTimeFormat() & ")"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Parameters.AddWithValue("@LID", LockID)
        CmdB.Parameters.AddWithValue("@RID", RID)
        CmdB.Parameters.AddWithValue("@RRID", ID)
        CmdB.Parameters.AddWithValue("@UUID", UUID)
        CmdB.Parameters.AddWithValue("@USERNAME", UserName)
        Dim R As DbCommandExecuteResult = CmdB.Execute()
        If R.ErrMsg <> "" Then
            C1MessageBox.Show(R.ErrMsg, MsgT3 & "E2113", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        LockTimer = New System.Windows.Threading.DispatcherTimer
        LockTimer.Interval = New TimeSpan(0, 0, 0, 60, 0)
        AddHandler LockTimer.Tick, AddressOf LockTimeTick
        LockTimer.Start()
    End Sub

    ''' <summary>
    ''' Empties the form for the next record after a new workflow record was submitted and the form
    ''' stays open (CloseEvent): the record's keys and pictures are dropped and the page is built
    ''' again from the template.
    ''' </summary>
    Private Sub ClearData()
        ID = "" : RRID = "" : FDID = "" : TDID = ""
        IsNext = False : IsHandle = False
        Ds.Tables("SYS_IMAGE").Rows.Clear()
        LoadPage()
    End Sub

    ''' <summary>
    ''' Gives each filled cell of a field with a link setting (SYS_HYPERLINK: "RID,table,field,type,
    ''' text" entries joined by "|") a hyperlink that shows the cell's text, so that HyperLinkShow
    ''' opens the linked record; the entry is chosen as HyperLinkShow chooses it, and its RID is the
    ''' screen tip (the report a type "1" link adds to). A cell's link is kept unless IsSort: after a
    ''' sort the values have moved under the links.
    ''' </summary>
    Private Sub SetHyperlink(ByVal IsSort As Boolean)
        Dim HT As DataTable = Ds.Tables("SYS_HYPERLINK")
        ExcelView.GetLock()
        Try
            For R As Integer = 1 To HT.Rows.Count
                Dim FR As SpreadsheetGear.IRange = Range(HT.Rows(R - 1)("FIELDNAME").ToString)
                If FR Is Nothing Then Continue For
                Dim HYCS() As String = Split(HT.Rows(R - 1)("HYPERLINK").ToString, "|")
                For i As Integer = 1 To FR.RowCount
                    Dim C As SpreadsheetGear.IRange = FR.Cells(i - 1, 0)
                    If C.Value Is Nothing OrElse (C.Hyperlinks.Count > 0 AndAlso Not IsSort) Then Continue For
                    Dim Text As String = C.Value.ToString
                    Dim CS() As String = Split(HYCS(0), ",")
                    For Each H As String In HYCS
                        If Split(H, ",").Length >= 5 AndAlso Text.IndexOf(Split(H, ",")(4)) >= 0 Then CS = Split(H, ",") : Exit For
                    Next
                    C.Hyperlinks.Add(C, "", C.Address, CS(0), Text)
                Next
            Next
        Finally
            ExcelView.ReleaseLock()
        End Try
    End Sub

    ''' <summary>
    ''' Turns the stored value "name|file" of each attachment field (附件型, FileList) back into the
    ''' link B_File makes: the name shown, the ClientBin file as screen tip (HyperLinkShow opens it,
    ''' UpdateData and InsertData store it again as "name|file").
    ''' </summary>
    Private Sub SetFileView()
        ExcelView.GetLock()
        Try
            For Each N As Object In FileList
                Dim FR As SpreadsheetGear.IRange = Range(N.ToString)
                If FR Is Nothing Then Continue For
                For i As Integer = 1 To FR.RowCount
                    Dim C As SpreadsheetGear.IRange = FR.Cells(i - 1, 0)
                    If C.Value Is Nothing OrElse C.Hyperlinks.Count > 0 OrElse InStr(C.Value.ToString, "|") = 0 Then Continue For
                    Dim P() As String = Split(C.Value.ToString, "|", 2)
                    C.Hyperlinks.Add(C, "", C.Address, P(1), P(0))
                Next
            Next
        Finally
            ExcelView.ReleaseLock()
        End Try
    End Sub

    ''' <summary>
    ''' The default value or list a field's DIMID names (DIMArea): after "下拉" the list of a
    ''' drop-down ("下拉是,否" gives "是,否"), otherwise the value; the program's # variables in it
    ''' (#当前日期, #当前用户姓名, ...) are replaced by theirs. Empty or "无" gives Nothing.
    ''' </summary>
    Private Function GetDIMValue(ByVal DIMName As String) As Object
        If DIMName = "" OrElse DIMName = "无" Then Return Nothing
        If Left(DIMName, 2) = "下拉" Then DIMName = Mid(DIMName, 3)
        Return Replace(GetVar(DIMName, "", "", AUID), "'", "")
    End Function
#End Region

#Region "保存、提交、退回"
    ''' <summary>
    ''' Saves the form: the save formulas (trigger 6) that extract into the form, the required, key
    ''' and data checks (the first failure is shown and nothing is written), the picture clean-up,
    ''' then a new record (InsertData) or the open one (UpdateData) and the save formulas that write
    ''' with its ID; the reserved numbers it used leave SYS_AGAINID, and on a workflow submit
    ''' (IsHandle) the next step's tasks are made. Msg shows the success message. False when
    ''' anything failed.
    ''' </summary>
    Private Function SaveReport(ByVal Msg As Boolean) As Boolean
        If Not ExeFormula(1, 6, "", "") Then Return False
        Dim M As String = VerifyRequired()
        If M = "" Then M = VerifyKey()
        If M = "" Then M = VerifyData()
        If M <> "" Then
            C1MessageBox.Show(M, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return False
        End If
        VerifyPIC()
        If ID = "" Then
            If Not InsertData(Msg, False) Then Return False
        ElseIf Not UpdateData(Msg) Then
            Return False
        End If
        If Not ExeFormula(2, 6, "", "") Then Return False
        DelAgainID()
        If IsWF AndAlso IsHandle Then
            If Not CreateNextNode() Then Return False
            IsNext = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' The busy state of a save, submit or send-back: IsSub (which keeps the form from closing) and
    ''' Save, Submit, Back and Prog disabled; False ends it.
    ''' </summary>
    Private Sub SetBusy(ByVal B As Boolean)
        IsSub = B
        B_Save.IsEnabled = Not B : B_Submit.IsEnabled = Not B : B_Back.IsEnabled = Not B : B_Prog.IsEnabled = Not B
    End Sub

    Private Sub B_Save_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Save.Click
        ' Saves and stays open; a plain save does not move the workflow on. ISSAVEMSG shows the
        ' success message. In test mode nothing is saved, as on closing (CloseEvent).
        If IsSub OrElse Test Then Exit Sub
        SetBusy(True)
        ExcelView.EndEdit()
        IsHandle = False
        SaveReport(IsSaveMsg)
        SetBusy(False)
    End Sub

    Private Sub B_SaveNew_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_SaveNew.Click
        ' Saves the form as a new record (InsertData under a new key), which the form goes on
        ' editing; the lock of the record it came from is released. Not in test mode.
        If IsSub OrElse IsWF OrElse Test Then Exit Sub
        SetBusy(True)
        ExcelView.EndEdit()
        IsHandle = False
        Dim OldID As String = ID, OldLock As String = LockID
        ID = "" : RRID = ""
        If SaveReport(IsSaveMsg) Then
            If OldLock <> "" Then
                ClearCmdB()
                CmdB.CommandText = "DELETE FROM SYS_REPORT_LOCK WHERE LID=@LID"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.NonQuery
                CmdB.Parameters.AddWithValue("@LID", OldLock)
                CmdB.Execute()
            End If
        Else
            ID = OldID : LockID = OldLock
        End If
        SetBusy(False)
    End Sub

    Private Sub B_Submit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Submit.Click
        ' Submits the workflow step (NodeSubmit 6): saves, makes the next step's tasks and closes;
        ' CLS False lets a new record's form stay open for the next one where CloseEvent allows it.
        ' Not in test mode, as B_Save.
        If IsSub OrElse Not IsWF OrElse Test Then Exit Sub
        SetBusy(True)
        ExcelView.EndEdit()
        NodeSubmit(6, False)
    End Sub

    Private Sub B_Back_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Back.Click
        ' Sends the task back (审批驳回) with a reason: allowed for a step marked ISBACK that has a
        ' previous step (not the start step, PID 起始).
        If IsSub OrElse Not IsWF OrElse FDID = "" Then Exit Sub
        ClearCmdB()
        CmdB.CommandText = "SELECT ISBACK,PID FROM SYS_FLOWDETAIL WHERE ID=@ID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.AddWithValue("@ID", FDID)
        Dim R As DbCommandExecuteResult = CmdB.Execute()
        If R.ErrMsg <> "" Then
            C1MessageBox.Show(R.ErrMsg, MsgT3 & "E2114", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        If R.ReaderResult.Rows.Count = 0 OrElse IsDBNull(R.ReaderResult.Rows(0)("ISBACK")) OrElse Not CBool(R.ReaderResult.Rows(0)("ISBACK")) _
            OrElse R.ReaderResult.Rows(0)("PID").ToString = "" OrElse R.ReaderResult.Rows(0)("PID").ToString = "起始" Then
            C1MessageBox.Show("当前流程节点不能退回！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim PIDs As String = R.ReaderResult.Rows(0)("PID").ToString
        AskText("请输入退回原因：", "", Sub(Remark As String) BackNode(PIDs, Remark))
    End Sub

    ''' <summary>
    ''' B_Back's work, in one transaction: the open task is done (NT 2) with the reason as
    ''' BACKREMARK, and each task it came from (PIDs, a comma list after a joint sign-off) is given
    ''' again, new and unread, to the user who handled it, with the same reason. NodeSubmit 7 then
    ''' closes the form.
    ''' </summary>
    Private Sub BackNode(ByVal PIDs As String, ByVal Remark As String)
        SetBusy(True)
        IsBack = True
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        Dim TI As New TransactionItem
        If AUID = "" Then
            TI.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID=@TUID,TDATE=" & GetDateTimeFormat() & ",BACKREMARK=@BACKREMARK WHERE ID=@ID"
            TI.Parameters.AddWithValue("@TUID", UUID)
        Else
            TI.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID=@TUID,TDATE=" & GetDateTimeFormat() & ",AUID=@AUID,AUNAME=@AUNAME,BACKREMARK=@BACKREMARK WHERE ID=@ID"
            TI.Parameters.AddWithValue("@TUID", AUID)
            TI.Parameters.AddWithValue("@AUID", UUID)
            TI.Parameters.AddWithValue("@AUNAME", UserName)
        End If
        TI.Parameters.AddWithValue("@BACKREMARK", Remark)
        TI.Parameters.AddWithValue("@ID", FDID)
        TI.CommandType = DbCommandType.Text
        CmdB.Transaction.Add(TI)
        For Each P As String In Split(PIDs, ",")
            If P = "" Then Continue For
            TI = New TransactionItem
            TI.CommandText = "INSERT INTO SYS_FLOWDETAIL(ID,WFID,NT,UUID,TUID,PUID,RID,RRID,NID,NN,PID,SDATE,DP,LUID,ISLOCK,ISUNDO,ISBACK,ISREDO,ISMAIL,EXECMODE,VALIDDAY,TRANSFERDATA,AUID,AUNAME,ISJK,BACKREMARK) " &
                "SELECT @NEWID,WFID,0,TUID || ',','',@PUID,RID,RRID,NID,NN,PID," & GetDateTimeFormat() & ",DP,'',0,ISUNDO,ISBACK,ISREDO,ISMAIL,EXECMODE,VALIDDAY,TRANSFERDATA,'','',ISJK,@BACKREMARK FROM SYS_FLOWDETAIL WHERE ID=@PID"
            TI.Parameters.AddWithValue("@NEWID", Guid.NewGuid.ToString)
            TI.Parameters.AddWithValue("@PUID", UUID)
            TI.Parameters.AddWithValue("@BACKREMARK", Remark)
            TI.Parameters.AddWithValue("@PID", P)
            TI.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(TI)
        Next
        Dim R As DbCommandExecuteResult = CmdB.Execute()
        If R.ErrMsg <> "" Then
            SetBusy(False)
            C1MessageBox.Show(R.ErrMsg, MsgT3 & "E2115", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        NodeSubmit(7, True)
    End Sub

    Private Sub B_Prog_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Prog.Click
        ' The record's workflow progress, as Report's TaskProg shows it.
        If ID = "" Then
            C1MessageBox.Show(CStr(Application.Current.Resources("C_Report091")), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim PW As New C1Window, WFP As New ChildProgress
        PW.Style = Application.Current.Resources("C1WindowStyle")
        WFP.RRID = ID
        WFP.W = PW
        PW.Content = WFP
        PW.Width = 920
        PW.Height = 570
        PW.CenterOnScreen()
        PW.Header = CStr(Application.Current.Resources("P_Report025"))
        PW.ShowMinimizeButton = False
        PW.ShowModal()
    End Sub

    ''' <summary>
    ''' A line of text from the user (Prompt): OK passes it to OK, Cancel drops it.
    ''' </summary>
    Private Sub AskText(ByVal Text As String, ByVal Value As String, ByVal OK As Action(Of String))
        Dim PW As New C1Window, P As New Prompt
        PW.Style = Application.Current.Resources("C1WindowStyle")
        PW.Header = MsgT1
        P.W = PW : P.Type = 1 : P.BT = Text : P.NR = Value
        PW.Content = P
        PW.ShowMaximizeButton = False : PW.ShowMinimizeButton = False : PW.IsResizable = False
        PW.CenterOnScreen()
        AddHandler P.OKButton.Click, Sub(s As Object, a As RoutedEventArgs)
                                         PW.Close()
                                         OK(P.T_NR.Text)
                                     End Sub
        PW.ShowModal()
    End Sub
#End Region

#Region "打印、输出"
    Private Sub B_Print_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Print.Click
        If Not PrintVerify() Then Exit Sub
        ExcelView.EndEdit()
        ExcelView.Print(SpreadsheetGear.Printing.PrintWhat.Sheet, True)
    End Sub

    Private Sub B_PrintPreview_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_PrintPreview.Click
        ' Also run by a fill formula flagged ISPREVIEW (ExecTQFormula).
        If Not PrintVerify() Then Exit Sub
        ExcelView.EndEdit()
        ExcelView.PrintPreview(SpreadsheetGear.Printing.PrintWhat.Sheet)
    End Sub

    ''' <summary>
    ''' The template's print check (ISPRINTVERIFY): the print right (REPORTPRINT) is read again from
    ''' SYS_PURVIEW, the user's own or a group's, before printing. Without the check the buttons'
    ''' visibility (SetPurview) stands for it.
    ''' </summary>
    Private Function PrintVerify() As Boolean
        If Not ISPrintVerify Then Return True
        ClearCmdB()
        CmdB.CommandText = "SELECT REPORTPRINT FROM SYS_PURVIEW WHERE (UUID=@UUID OR UUID IN (SELECT UGID FROM SYS_USERS_LINK WHERE UUID=@UUID)) AND RID=@RID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.AddWithValue("@UUID", UUID)
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim R As DbCommandExecuteResult = CmdB.Execute()
        If R.ErrMsg <> "" Then
            C1MessageBox.Show(R.ErrMsg, MsgT3 & "E2116", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return False
        End If
        If Not R.ReaderResult.Rows.Any(Function(Rw) Not IsDBNull(Rw(0)) AndAlso CBool(Rw(0))) Then
            C1MessageBox.Show("您没有打印该报表的权限！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    Private Sub B_Outpt_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Outpt.Click
        ' Exports the form as ChildOutput does. The template's OUTPUTSET ("outline,headings,zeros,
        ' tabs,scrollbars,buttons,formulas,password", ChildProperty) is applied to a copy, so the
        ' open form stays as it is: what the file's window shows, form buttons and labels (removed
        ' when 0), formulas (values only when 0) and the file password.
        Dim ExcelFile As New Microsoft.Win32.SaveFileDialog()
        ExcelFile.DefaultExt = "xlsx"
        ExcelFile.FileName = RName
        ExcelFile.Filter = CType(Application.Current.Resources("C_Output022"), String) + "(*.xls)|*.xls|" + CType(Application.Current.Resources("C_Output023"), String) + "(*.xlsx)|*.xlsx|" + CType(Application.Current.Resources("C_Output024"), String) + "(*.xlsm)|*.xlsm"
        If ExcelFile.ShowDialog() <> True Then Exit Sub
        Dim Fmt As SpreadsheetGear.FileFormat = If(ExcelFile.FilterIndex = 1, SpreadsheetGear.FileFormat.Excel8, If(ExcelFile.FilterIndex = 2, SpreadsheetGear.FileFormat.OpenXMLWorkbook, SpreadsheetGear.FileFormat.OpenXMLWorkbookMacroEnabled))
        Dim OS() As String = Split(OUTPUTSET, ",")
        Try
            ExcelView.EndEdit()
            ExcelView.GetLock()
            Dim ExcelData() As Byte = ExcelView.ActiveWorkbook.SaveToMemory(Fmt)
            ExcelView.ReleaseLock()
            If OS.Length = 8 Then
                Dim WB As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbookSet(System.Globalization.CultureInfo.CurrentCulture).Workbooks.OpenFromMemory(ExcelData)
                WB.WindowInfo.DisplayWorkbookTabs = OS(3) = "1"
                WB.WindowInfo.DisplayHorizontalScrollBar = OS(4) = "1" : WB.WindowInfo.DisplayVerticalScrollBar = OS(4) = "1"
                For Each WS As SpreadsheetGear.IWorksheet In WB.Worksheets
                    WS.WindowInfo.DisplayOutline = OS(0) = "1" : WS.WindowInfo.DisplayHeadings = OS(1) = "1" : WS.WindowInfo.DisplayZeros = OS(2) = "1"
                    If OS(5) <> "1" Then
                        For i As Integer = WS.Shapes.Count - 1 To 0 Step -1
                            If WS.Shapes(i).FormControlType = SpreadsheetGear.Shapes.FormControlType.Button OrElse WS.Shapes(i).FormControlType = SpreadsheetGear.Shapes.FormControlType.Label Then WS.Shapes(i).Delete()
                        Next
                    End If
                    If OS(6) <> "1" Then
                        For Each C As SpreadsheetGear.IRange In WS.UsedRange
                            If C.HasFormula Then C.Value = C.Value
                        Next
                    End If
                Next
                ExcelData = If(OS(7) = "", WB.SaveToMemory(Fmt), WB.SaveToMemory(Fmt, OS(7)))
            End If
            IO.File.WriteAllBytes(ExcelFile.FileName, ExcelData)
            C1MessageBox.Show(CType(Application.Current.Resources("C_Output018"), String), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            UserLog("输出", RName & "(" & ID & ")")
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
            C1MessageBox.Show(ex.Message, MsgT3 & "E2117", C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
        End Try
    End Sub
#End Region

#Region "图片"
    Private Sub B_Pic_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_Pic.Click
        ' B_Camera's checks: not in view mode, an editable picture field under the selection.
        If TYPE = 3 Then
            C1MessageBox.Show("查看状态下不能插入图片！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim Pf As String = PicField()
        If Pf <> "" Then InsertPic(Pf)
    End Sub

    ''' <summary>
    ''' The picture field (ImgList) under the selection when it may take a picture: editable
    ''' (ISEDIT) and, in a workflow, in the step's edit list; DTFI keeps its DATATYPEID. "" after
    ''' the message (C_Add081, 082, 083) otherwise. B_Camera and B_Pic check with it.
    ''' </summary>
    Private Function PicField() As String
        Dim Pf As String = ""
        ExcelView.GetLock()
        Dim o As Integer = ImgList.Count
        For i As Integer = 1 To o
            If Range(ImgList.Item(i)).Intersect(ExcelView.RangeSelection) IsNot Nothing Then
                Pf = ImgList.Item(i)
                Exit For
            End If
        Next
        ' The lock is released before the modal message so the view is not left locked.
        ExcelView.ReleaseLock()
        If Pf = "" Then
            C1MessageBox.Show(Application.Current.Resources("C_Add081"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Return ""
        End If
        Dim Rows = From ROW As System.Data.Wpf.Sqlite.DataRow In Ds.Tables("SYS_TABLEFIELD").Rows Where ROW.Item("FIELDNAME") = Pf
        If Rows.Count > 0 Then
            If Rows(0).Item("ISEDIT") = False Then
                C1MessageBox.Show(Application.Current.Resources("C_Add082"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Return ""
            End If
            ' DTFI keeps its previous value when the field has no SYS_TABLEFIELD row.
            DTFI = Rows(0).Item("DATATYPEID")
        End If
        If IsWF = True Then
            Dim S1 As String = GetTaskFieldList("Edit")
            If InStr(S1, "全部,", CompareMethod.Binary) = 0 Then
                ' The trailing comma stops a field name from matching a longer name that begins
                ' with it.
                If InStr(S1, Pf + ",", CompareMethod.Binary) = 0 Then
                    C1MessageBox.Show(Application.Current.Resources("C_Add083"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Return ""
                End If
            End If
        End If
        Return Pf
    End Function

    ''' <summary>
    ''' Puts a picture into the picture field Field, in the selected row (row 0 of a header field):
    ''' a file the user chooses, or Frame, the PNG a camera took (B_Camera). A 图片型 field
    ''' (DATATYPEID 4) embeds the bytes as ViewData does, with the SYS_IMAGE row the save reads them
    ''' from; a 附件图片型 field (7) keeps them in ClientBin under a new name, as B_File does, and
    ''' shows it with FileImg. The cell holds the shape's or the file's name, hidden by ";;;"; a
    ''' picture it named before is removed.
    ''' </summary>
    Private Sub InsertPic(ByVal Field As String, Optional ByVal Frame() As Byte = Nothing)
        Dim Rows = From ROW As System.Data.Wpf.Sqlite.DataRow In Ds.Tables("SYS_TABLEFIELD").Rows Where ROW.Item("FIELDNAME") = Field
        If Rows.Count = 0 Then Exit Sub
        Dim Src As String = "Camera.png"
        If Frame Is Nothing Then
            Dim d As New Microsoft.Win32.OpenFileDialog
            d.Filter = "图片文件(*.jpg;*.jpeg;*.png;*.bmp;*.gif)|*.jpg;*.jpeg;*.png;*.bmp;*.gif"
            If d.ShowDialog() <> True Then Exit Sub
            Src = d.FileName
        End If
        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
        If IsProtect Then ProtectExcel(False, ExcelView.ActiveWorkbook)
        ExcelView.GetLock()
        Try
            Dim Bytes() As Byte = If(Frame, IO.File.ReadAllBytes(Src))
            Dim Off As Integer = If(CInt(Rows(0)("TABLETYPE")) = 1, 0, ExcelView.RangeSelection.Row - Range(Field).Row)
            Dim C As SpreadsheetGear.IRange = Range(Field).Cells(Off, 0)
            Dim WS As SpreadsheetGear.IWorksheet = C.Worksheet
            If C.Value IsNot Nothing AndAlso WS.Shapes(C.Value.ToString) IsNot Nothing Then WS.Shapes(C.Value.ToString).Delete()
            If Val(Rows(0)("DATATYPEID").ToString) = 7 Then
                Dim Name As String = Guid.NewGuid.ToString & IO.Path.GetExtension(Src)
                IO.Directory.CreateDirectory(IO.Path.Combine(IO.Directory.GetCurrentDirectory, "ClientBin"))
                IO.File.WriteAllBytes(IO.Path.Combine(IO.Directory.GetCurrentDirectory, "ClientBin", Name), Bytes)
                C.Value = Name
                C.NumberFormat = ";;;"
                FileImg(ExcelView.ActiveWorkbook, Range, Field, "FI", Name, Off, Ds.Tables("SYS_IMAGE"), TYPE, IsWF, WFEF, False)
            Else
                Dim Sh As SpreadsheetGear.Shapes.IShape = WS.Shapes.AddPicture(Bytes, WS.WindowInfo.ColumnToPoints(C.Column) + 1.5, WS.WindowInfo.RowToPoints(C.Row) + 1.5, C.MergeArea.Width - 2, C.MergeArea.Height - 2)
                Sh.Name = Guid.NewGuid.ToString
                Sh.Locked = C.Locked
                C.Value = Sh.Name
                C.NumberFormat = ";;;"
                Dim Dr As DataRow = Ds.Tables("SYS_IMAGE").NewRow
                Dr("FILEID") = Sh.Name
                Dr("FIELDNAME") = Field
                Dr("IMGDATA") = Bytes
                Ds.Tables("SYS_IMAGE").Rows.Add(Dr)
            End If
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
            C1MessageBox.Show(ex.Message, MsgT3 & "E2118", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
        If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
        If IsProtect Then ProtectExcel(True, ExcelView.ActiveWorkbook)
        AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
    End Sub
#End Region

#Region "设计工具"
    Private Sub B_SaveSize_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_SaveSize.Click
        ' Keeps the window's size as the template's (SYS_TEMPLATE WINDOWW/WINDOWH), which the hosts
        ' open it with (GetWindowWH).
        If W Is Nothing Then Exit Sub
        WindowW = CInt(W.ActualWidth) : WindowH = CInt(W.ActualHeight)
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_TEMPLATE SET WINDOWW=@WINDOWW,WINDOWH=@WINDOWH WHERE RID=@RID"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Parameters.AddWithValue("@WINDOWW", WindowW)
        CmdB.Parameters.AddWithValue("@WINDOWH", WindowH)
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim R As DbCommandExecuteResult = CmdB.Execute()
        If R.ErrMsg = "" Then
            C1MessageBox.Show("保存尺寸完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Else
            C1MessageBox.Show(R.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub B_DeBug_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles B_DeBug.Click
        ' Shows or hides the SQL that the formulas write in test mode.
        DeBugText.Visibility = If(DeBugText.Visibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
    End Sub
#End Region

End Class
