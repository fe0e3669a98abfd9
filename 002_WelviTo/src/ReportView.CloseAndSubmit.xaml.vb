' Handles submitting and closing a report view that is part of a workflow. NodeSubmit is the entry
' point. For a new record it runs three checks, then CreateStartNode writes a start row to
' SYS_FLOWDETAIL, and then it hands off to CloseEvent. CloseEvent saves the report, runs the
' formula sets and releases locks. It then either clears the form for another entry or leaves: JM
' "0" goes to OpenFrom or back in NG, and JM "1" closes window W. RRID is shared state: an empty
' value marks a record with no start row, and both error returns of CreateStartNode clear it.
Imports C1.WPF.DateTimeEditors
Imports C1.WPF
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear
Imports System.Net.Mail
Imports SpreadsheetGear.Windows.Controls
Imports SpreadsheetGear.Drawing
Imports System.Windows.Navigation
Imports System.Windows.Threading

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

    '通用方法：关闭事件
    Private Sub CloseEvent(MBB As Integer, Optional CLS As Boolean = False)
        ' The extra ID lock is released first, even in test mode, so a failed save below leaves it
        ' already released.
        UnlockAgainID()
        If Test = True Then
            Exit Sub
        End If
        ' Saving happens only for MBB 6, and then only when IsCloseMsg is False or the view is a
        ' workflow. Any other MBB skips straight to unlocking and leaving.
        If (MBB = 6 And IsCloseMsg = False) Or (MBB = 6 And IsWF = True) Then
            ' Ending the edit commits a cell still being typed in, so SaveReport sees its value.
            Me.ExcelView.EndEdit()
            If IsWF = True Then
                ' Formula set 1 runs before saving. If it fails, nothing is saved and the view
                ' stays open, no longer busy.
                If Me.ExeFormula(1, 7, "", "") = False Then
                    SetBusy(False)
                    Exit Sub
                End If
            End If
            ' After a failed save, the buttons are re-enabled and IsSub is cleared so the user can
            ' retry. The view stays open and no later formula set runs.
            If SaveReport(False) = False Then
                Me.B_Save.IsEnabled = True
                Me.B_Submit.IsEnabled = True
                Me.B_Back.IsEnabled = True
                Me.B_Prog.IsEnabled = True
                IsSub = False
                Exit Sub
            End If
            If IsWF = True Then
                ' Sets 6, 4, 3 and 2 run in this order after the save. The first failure stops the
                ' rest and skips unlocking and closing; the form is no longer busy then.
                If Me.ExeFormula(6, 7, "", "") = False Then
                    SetBusy(False)
                    Exit Sub
                End If
                If Me.ExeFormula(4, 7, "", "") = False Then
                    SetBusy(False)
                    Exit Sub
                End If
                If Me.ExeFormula(3, 7, "", "") = False Then
                    SetBusy(False)
                    Exit Sub
                End If
                If Me.ExeFormula(2, 7, "", "") = False Then
                    SetBusy(False)
                    Exit Sub
                End If
            End If
        End If
        ' The node lock is cleared only for workflow views, and only once every save and formula
        ' step above has passed or been skipped.
        If IsWF = True Then UpdateNodeLock("0")
        ' This branch keeps the view open for a new workflow record (VerID 3, TYPE 1) that is not
        ' moving to a next node and has CLS False. Clearing RRID and the data makes NodeSubmit
        ' treat the next submit as new. NodeSubmit passes CLS True by default, so it never reaches
        ' this branch unless the caller passes False.
        If VerID = 3 And TYPE = 1 And IsWF = True And IsNext = False And CLS = False Then
            RRID = ""
            Me.B_Save.IsEnabled = True
            Me.B_Submit.IsEnabled = True
            Me.B_Back.IsEnabled = True
            Me.B_Prog.IsEnabled = True
            IsSub = False
            ClearData()
            ' The message shows only when IsNTS is False; either way the view stays open.
            If IsNTS = False Then
                C1.WPF.C1MessageBox.Show(CStr(Application.Current.Resources("C_Add099")), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                Exit Sub
            End If
        Else
            ' JM "0" unlocks the record before leaving, then goes to the source through OpenFrom
            ' when IsOpen is set, and back in NG otherwise.
            If JM = "0" Then
                If IsOpen = True Then
                    UnLockRecord()
                    OpenFrom()
                Else
                    UnLockRecord()
                    NG.GoBack()
                End If
            End If
            ' Unlike JM "0", OpenFrom runs here before the record is unlocked, and only when SCE
            ' exists. QL is set to True before W is closed.
            If JM = "1" Then
                If IsOpen = True And SCE IsNot Nothing Then
                    OpenFrom()
                End If
                UnLockRecord()
                QL = True
                W.Close()
            End If
        End If
    End Sub

    '通用方法：关闭视图
    Private Sub CloseView()
        ' Leaves exactly as the end of CloseEvent does, but with no save, no formulas and no
        ' release of the ID or node locks.
        If JM = "0" Then
            If IsOpen = True Then
                UnLockRecord()
                OpenFrom()
            Else
                UnLockRecord()
                NG.GoBack()
            End If
        End If
        If JM = "1" Then
            If IsOpen = True And SCE IsNot Nothing Then
                OpenFrom()
            End If
            UnLockRecord()
            QL = True
            W.Close()
        End If
    End Sub

    '通用方法：打开源文件
    Private Sub OpenFrom()
        Dim we As Grid, T As C1TabControl, m, n As Integer, E As C1TabItem
        ' NG.GoBack is reached only when UserModule is False.
        If UserModule = False Then
            If SCE Is Nothing Then
                NG.GoBack()
            Else
                we = CType(Me.Parent, Grid).Parent
                ' The host is recognized by its full type name as a string, so renaming or moving
                ' SCExcel sends control to the other branch.
                If we.Parent.GetType.ToString = "WelviTo.SCExcel" Then
                    ' The banner button is found by position: child 1 of the StackPanel at child 6
                    ' of the outer Grid. Reordering those children changes which control is
                    ' checked, and a control of another type there makes the cast throw.
                    Dim Ba As RadioButton = CType(CType(CType(CType(CType(CType(CType(we.Parent, SCExcel).Parent, Grid).Parent, Grid).Parent, Home).Parent, Frame).Parent, Grid).Children(6), StackPanel).Children(1)
                    Ba.IsChecked = True
                    BannerSel(Ba, 1)
                    NG.GoBack()
                Else
                    Dim G1 As Grid = we.Children(0)
                End If
            End If
        Else
            ' In a user module the tab control is always child 7 of the Grid that holds the Frame.
            ' Only the parent chain used to reach it differs between a direct Frame, a Report and
            ' an SCExcel host.
            If Me.Parent.GetType.ToString = "System.Windows.Controls.Frame" Then
                T = CType(CType(Me.Parent, Frame).Parent, Grid).Children(7)
                m = T.Items.Count
                For n = 1 To m
                    E = T.Items(n - 1)
                Next
            Else
                Dim R As Grid = CType(Me.Parent, Grid).Parent
                ' Any host other than a Report is cast to SCExcel, so an unexpected host throws an
                ' invalid cast.
                If R.Parent.GetType.ToString = "WelviTo.Report" Then
                    T = CType(CType(CType(R.Parent, Report).Parent, Frame).Parent, Grid).Children(7)
                Else
                    T = CType(CType(CType(CType(CType(CType(R.Parent, SCExcel).Parent, Grid).Parent, Grid).Parent, Home).Parent, Frame).Parent, Grid).Children(7)
                End If
                m = T.Items.Count
                For n = 1 To m
                    E = T.Items(n - 1)
                Next
            End If
        End If
    End Sub

    '通用方法：节点提交
    Private Sub NodeSubmit(T As Integer, Optional CLS As Boolean = True)                 '6.提交节点；7.保存节点
        ' IsHandle is set before validation, so it stays True even when a check stops the submit.
        If T = 6 Then
            IsHandle = True
            ' A record counts as new only when TYPE is 1 and both ID and RRID are empty. An
            ' existing record goes straight to CloseEvent without checks.
            If TYPE = 1 And ID = "" And RRID = "" Then                 '新建状态的节点提交
                Dim MSG As String
                ' Checks run in the order required fields, key, data. The first non-empty message
                ' is shown and the remaining checks are skipped.
                MSG = VerifyRequired()
                If MSG <> "" Then
                    Me.B_Save.IsEnabled = True
                    Me.B_Submit.IsEnabled = True
                    Me.B_Back.IsEnabled = True
                    Me.B_Prog.IsEnabled = True
                    IsSub = False
                    C1.WPF.C1MessageBox.Show(MSG, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
                MSG = VerifyKey()
                If MSG <> "" Then
                    Me.B_Save.IsEnabled = True
                    Me.B_Submit.IsEnabled = True
                    Me.B_Back.IsEnabled = True
                    Me.B_Prog.IsEnabled = True
                    IsSub = False
                    C1.WPF.C1MessageBox.Show(MSG, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
                MSG = VerifyData()
                If MSG <> "" Then
                    Me.B_Save.IsEnabled = True
                    Me.B_Submit.IsEnabled = True
                    Me.B_Back.IsEnabled = True
                    Me.B_Prog.IsEnabled = True
                    IsSub = False
                    C1.WPF.C1MessageBox.Show(MSG, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
                ' CreateStartNode shows its own error, so a failure here only restores the buttons
                ' and IsSub.
                If CreateStartNode() = False Then
                    Me.B_Save.IsEnabled = True
                    Me.B_Submit.IsEnabled = True
                    Me.B_Back.IsEnabled = True
                    Me.B_Prog.IsEnabled = True
                    IsSub = False
                    Exit Sub
                End If
                CloseEvent(6, CLS)
            Else
                CloseEvent(6, CLS)
            End If
            Exit Sub
        End If
        ' T 7 leaves without saving; any other T does nothing.
        If T = 7 Then
            UnlockAgainID()
            If JM = "0" Then
                UnLockRecord()
                NG.GoBack()
            End If
            If JM = "1" Then
                ' Only the JM "1" path resets the node lock before closing.
                UpdateNodeLock(False)
                UnLockRecord()
                QL = True
                W.Close()
            End If
        End If
    End Sub

    '通用方法：创建起始节点
    Private Function CreateStartNode() As Boolean
        Dim FN As String = Nothing
        Dim Nodes(), Attrs(), KV(), Fields() As String
        Dim DP As String = ""
        ' The server time is read once, so SDATE and TDATE are identical. This read is outside the
        ' Try, so a failure here reaches the caller.
        Dim SD As DateTime = CDate(GetServerTime())
        Try
            ' FlowNodes(0) is split on ▲ into parts. Part 8 is split on △ into attributes, and
            ' attribute 6 is key=value with a comma list of fields as its value. A missing part
            ' throws and ends in the E2063 path.
            Nodes = Split(FlowNodes(0), "▲")
            Attrs = Split(Nodes(8), "△")
            KV = Split(Attrs(6), "=")
            Dim Res As DbCommandExecuteResult
            ' An empty list or 无 leaves DP empty.
            If KV(1) <> "" And KV(1) <> "无" Then
                Fields = Split(KV(1), ",")
                For k As Integer = 1 To Fields.Count
                    Try
                        ExcelView.GetLock()
                        FN = Fields(k - 1)
                        ' A field not found in SYS_TABLEFIELD adds nothing to DP, not even a
                        ' comma. A field whose read fails still keeps an empty place.
                        Dim Rows As IEnumerable(Of DataRow) = Ds.Tables("SYS_TABLEFIELD").Rows.Where(Function(Row) Row("FIELDNAME") = FN)
                        If Rows.Count > 0 Then
                            ' Date fields are converted with the workbook's NumberToDateTime;
                            ' other types use the value's text form.
                            If Rows(0)("DATATYPE") = "日期型" Then
                                DP = DP & Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(Fields(k - 1)).Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss") & ","
                            Else
                                DP = DP & Range(Fields(k - 1)).Cells(0, 0).Value.ToString() & ","
                            End If
                        End If
                        ExcelView.ReleaseLock()
                    Catch ex As Exception
                        ' If reading a field fails, the workbook lock is released only if it is
                        ' still held, saving is disabled, and the field keeps an empty place in DP
                        ' before the loop moves on to the next field.
                        If ExcelView.ActiveWorkbookSet.HasLock Then
                            ExcelView.ReleaseLock()
                        End If
                        B_Save.IsEnabled = False
                        DP = DP & ","
                    End Try
                Next
                ' The trailing comma is trimmed. Example: F1 holds 12, F2 is not listed and
                ' reading F3 fails. DP then grows to "12," and then "12,,", and the trim leaves
                ' "12,".
                If DP.Length > 0 Then
                    DP = Left(DP, DP.Length - 1)
                End If
            End If
            ClearCmdB()
            CmdB.CommandText = "INSERT INTO SYS_FLOWDETAIL(ID,WFID,NT,UUID,TUID,PUID,RID,RRID,NID,NN,PID,SDATE,TDATE,DP,LUID,ISLOCK,ISUNDO,ISBACK,ISREDO,ISMAIL,TRANSFERDATA,AUID,AUNAME,ISJK)  Values(@ID,@WFID,@NT,@UID,@TUID,@PUID,@RID,@RRID,@NID,@NN,@PID,@SDate,@TDate,@DP,@LUID,@Islock,@IsUndo,@IsBack,@IsRedo,@IsMail,'','','',@IsJK)"
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            ' RRID and FDID get new GUIDs before the insert, and both stay set after success. On
            ' failure only RRID is cleared again.
            RRID = Guid.NewGuid().ToString()
            FDID = Guid.NewGuid().ToString()
            CmdB.Parameters.AddWithValue("@ID", FDID)
            CmdB.Parameters.AddWithValue("@WFID", WFID)
            CmdB.Parameters.AddWithValue("@NT", 1)
            ' UID stores the user followed by a comma, while TUID stores the bare user.
            CmdB.Parameters.AddWithValue("@UID", UUID & ",")
            CmdB.Parameters.AddWithValue("@TUID", UUID)
            CmdB.Parameters.AddWithValue("@PUID", "")
            CmdB.Parameters.AddWithValue("@RID", RID)
            CmdB.Parameters.AddWithValue("@RRID", RRID)
            KV = Split(Nodes(1), "=")
            CmdB.Parameters.AddWithValue("@NID", KV(1))
            KV = Split(Nodes(2), "=")
            CmdB.Parameters.AddWithValue("@NN", RName & "-" & KV(1))
            CmdB.Parameters.AddWithValue("@PID", "起始")
            CmdB.Parameters.AddWithValue("@SDate", SD)
            CmdB.Parameters.AddWithValue("@TDate", SD)
            CmdB.Parameters.AddWithValue("@DP", DP)
            CmdB.Parameters.AddWithValue("@LUID", "")
            CmdB.Parameters.AddWithValue("@Islock", False)
            ' Attributes 7 to 9 give the undo, back and redo flags. CBool throws on non-Boolean
            ' text, which ends in the E2063 path.
            KV = Split(Attrs(7), "=")
            CmdB.Parameters.AddWithValue("@IsUndo", CBool(KV(1)))
            KV = Split(Attrs(8), "=")
            CmdB.Parameters.AddWithValue("@IsBack", CBool(KV(1)))
            KV = Split(Attrs(9), "=")
            CmdB.Parameters.AddWithValue("@IsRedo", CBool(KV(1)))
            CmdB.Parameters.AddWithValue("@IsMail", False)
            CmdB.Parameters.AddWithValue("@IsJK", False)
            Res = CmdB.Execute()
            ' A database error arrives in ErrMsg rather than as an exception. Clearing RRID lets a
            ' retry count as a new record.
            If Res.ErrMsg <> "" Then
                C1.WPF.C1MessageBox.Show(CStr(Application.Current.Resources("C_Add071")) & Res.ErrMsg, MsgT3 & "E2064", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                RRID = ""
                Return False
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E2063", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            RRID = ""
            Return False
        End Try
        Return True
    End Function
End Class
