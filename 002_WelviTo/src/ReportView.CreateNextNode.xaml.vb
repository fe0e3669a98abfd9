Imports SpreadsheetGear
Imports SpreadsheetGear.Data
Imports SpreadsheetGear.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite
Partial Public Class ReportView : Inherits UserControl

    Private Function CreateNextNode() As Boolean '创建下一流程节点
        If FlowLinks Is Nothing Then Return False
        If FlowLinks.Count > 0 Then '有下一处理节点
            For k As Integer = 1 To FlowLinks.Count
                Dim Para() As String
                Dim IsTJM As Boolean = False
                Dim IsTJ2 As Boolean = False
                Dim NN As String = ""
                Para = Split(FlowLinks(k - 1), "▲")
                Dim ToID As String = Split(Para(2), "=")(1) '获取下一节点ID
                Dim LxT As String = ReplaceLxtj(Para(3)) '获取连线条件表达式
                If LxT <> "" Then
                    Dim Rs0 As IEnumerable(Of DataRow) = Ds.Tables("SYS_TABLE").Rows.Where(Function(Row) Row("TABLETYPE") = 1)  '单据
                    If (Rs0.Count > 0) Then
                        Dim Rs2 As IEnumerable(Of DataRow) = Ds.Tables("SYS_TABLE").Rows.Where(Function(Row) Row("TABLETYPE") <> 1)  '明细
                        If (Rs2.Count = 0) Then  '如果没有明细单
                            NN = Rs0(0)("TABLENAME").ToString
                        Else '如果有明细单
                            For j As Integer = 1 To Rs2.Count
                                If NN = "" Then
                                    NN = (" [" + Rs0(0)("TABLENAME") + "] LEFT JOIN [" + Rs2(j - 1)("TABLENAME") + "] On [" _
                                                        + Rs0(0)("TABLENAME") + "].ID = [" + Rs2(j - 1)("TABLENAME") + "].ID")
                                Else
                                    NN = (" [" + Rs2(j - 1)("TABLENAME") + "] RIGHT JOIN (" + NN + ") On [" _
                                      + Rs0(0)("TABLENAME") + "].ID = [" + Rs2(j - 1)("TABLENAME") + "].ID")
                                End If
                            Next
                        End If
                        LxT = Replace(LxT, " 并且 ", " AND ")
                        LxT = Replace(LxT, " 或者 ", " OR ")
                        LxT = GetVar(LxT, "", "", "") '替换条件中的变量
                        ClearCmdB()
                        CmdB.CommandText = "SELECT COUNT(*) FROM " + NN + " WHERE " + Rs0(0)("TABLENAME") + ".ID='" + Replace(ID, "'", "''") + "' AND (" + LxT + ")"
                        CmdB.ExecuteType = DbExecuteType.Reader
                        CmdB.CommandType = DbCommandType.Text
                        Dim Re As DbCommandExecuteResult = CmdB.Execute()
                        If Re.ErrMsg = "" Then
                            If Re.ReaderResult.Rows.Count > 0 Then
                                If Re.ReaderResult.Rows(0)(0) = 0 Then IsTJM = True
                            End If
                        Else
                            C1MessageBox.Show(CType(Application.Current.Resources("C_Add070"), String) + Re.ErrMsg, MsgT3 + "E2065", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                            Return False
                        End If
                    Else
                        IsTJM = True
                    End If
                End If
                If IsTJM = False Then
                    Dim Str0 As String
                    Dim Para1(), Para2() As String
                    Dim Lk As New ChildField
                    NextNodes = GetNodeLink("ID=" & ToID)
                    Dim Str6 As String = ""
                    NextUID = ""
                    Para = Split(NextNodes(0), "▲") '分解主界面参数
                    Para1 = Split(Para(8), "△")
                    Str0 = Split(Para1(6), "=")(1)
                    If Str0 <> "" And Str0 <> "无" Then
                        Dim Str00() As String = Split(Str0, ",")
                        For j As Integer = 1 To Str00.Count
                            Try
                                ExcelView.GetLock()
                                Lk.SourceField = Str00(j - 1)
                                Dim Rs0 As IEnumerable(Of DataRow) = Ds.Tables("SYS_TABLEFIELD").Rows.Where(AddressOf Lk.Fun_SourceField)  '单据
                                If (Rs0.Count > 0) Then
                                    If Rs0(0)("DATATYPE") = "日期型" Then
                                        Str6 += Format(ExcelView.ActiveWorkbook.NumberToDateTime(Range(Str00(j - 1)).Cells(0, 0).Value), "yyyy-MM-dd HH:mm:ss") + ","
                                    Else
                                        Str6 += (Range(Str00(j - 1)).Cells(0, 0).Value).ToString + ","
                                    End If
                                End If
                                ExcelView.ReleaseLock()
                            Catch ex As Exception
                                If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
                                Str6 += ","
                            End Try
                        Next
                        If Str6.Length > 0 Then Str6 = Microsoft.VisualBasic.Left(Str6, Str6.Length - 1)
                    End If

                    Para2 = Split(Para1(10), "=")
                    If Para2(1) = "指定" Then  'if9
                        If Para1.Length > 14 Then
                            Para2 = Split(Para1(14), "=")
                            IsTJ2 = CBool(Para2(1))
                        End If
                        '原流程代码
                        Dim Rf As New ChildField
                        Dim DtDept As New DataTable
                        Dim DtUsers As New DataTable
                        ClearCmdB()
                        CmdB.CommandText = ("SELECT PID,DID,DEPTNAME FROM SYS_DEPT ORDER BY DEPTNUMBER")
                        CmdB.CommandType = DbCommandType.Text
                        CmdB.ExecuteType = DbExecuteType.Reader
                        Dim Re As DbCommandExecuteResult = CmdB.Execute()
                        If Re.ErrMsg = "" Then
                            DtDept = Re.ReaderResult
                            Re.ReaderResult = Nothing
                            Re = Nothing
                        Else
                            C1MessageBox.Show(Re.ErrMsg, MsgT3 + "2066", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                            Return False
                        End If
                        ClearCmdB()
                        CmdB.CommandText = "SELECT UUID,USERNAME,DID FROM SYS_USER WHERE ISENABLE='1' ORDER BY SEQ"
                        CmdB.CommandType = DbCommandType.Text
                        CmdB.ExecuteType = DbExecuteType.Reader
                        Re = CmdB.Execute()
                        If Re.ErrMsg = "" Then
                            DtUsers = Re.ReaderResult
                            Re.ReaderResult = Nothing
                            Re = Nothing
                        Else
                            C1MessageBox.Show(Re.ErrMsg, MsgT3 + "E2067", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                            Return False
                        End If
                        '原流程代码
                        ' The submitter ticks the next node's users in a department tree; ChildUserClose
                        ' passes them to ExecNextNode with the node's parts that Rf carries.
                        Dim Root As New C1TreeViewItem With {.Tag = "-1", .Header = Split(Para(2), "=")(1), .IsExpanded = True}
                        SetUserTree(Root, DtDept, DtUsers)
                        Rf.TreeField.Items.Add(Root)
                        Rf.Nodes = Para : Rf.NodeProperty = Para1 : Rf.DP = Str6 : Rf.ID = ID : Rf.FDID = FDID
                        Dim Fw As New C1Window
                        Fw.Style = Application.Current.Resources("C1WindowStyle")
                        Rf.w = Fw
                        Fw.Content = Rf
                        Fw.Header = Split(Para(2), "=")(1)
                        Fw.ShowMaximizeButton = False : Fw.ShowMinimizeButton = False
                        AddHandler Fw.Closed, AddressOf ChildUserClose
                        Fw.CenterOnScreen()
                        Fw.ShowModal()
                    Else
                        'else 9   
                        If Para2(1) = "起始" Then
                            NextUID = GetStartUID() + ","  '取得起始节点上的人员iD
                            If NextUID = "," Then NextUID = UUID + NextUID
                            ExecNextNode(NextUID, Para, Para1, Str6, ID, FDID)  '新：传递人员ID与
                        ElseIf Para2(1) = "上步" Then
                            NextUID = UUID + "," '取得上步人员ID
                            ExecNextNode(NextUID, Para, Para1, Str6, ID, FDID)   '新：传递人员ID
                        ElseIf Para2(1) = "人员" Then
                            Para2 = Split(Para1(12), "=")
                            NextUID = Para2(1) + ","
                            ExecNextNode(NextUID, Para, Para1, Str6, ID, FDID)   '新：传递人员ID
                        ElseIf Para2(1) = "部门" Then
                            Para2 = Split(Para1(12), "=")
                            NextUID = GetDeptUID(Para2(1)) + ","
                            ExecNextNode(NextUID, Para, Para1, Str6, ID, FDID)   '新：传递人员ID
                        ElseIf Para2(1) = "字段" Then
                            Para2 = Split(Para1(12), "=")
                            NextUID = GetFieldUID(Para2(1)) + ","
                            ExecNextNode(NextUID, Para, Para1, Str6, ID, FDID)   '新：传递人员ID
                        ElseIf Para2(1) = "用户组" Then
                            If VerID = 3 Then  '如果是WEB版      '2017-08-26
                                Para2 = Split(Para1(12), "=") '这个为用户组id
                                NextUID = GetUsersUID(Para2(1)) + ","
                                ExecNextNode(NextUID, Para, Para1, Str6, ID, FDID)   '新：传递人员ID
                            End If  '2017-08-26
                        ElseIf Para2(1) = "代码段" Then
                            If VerID = 3 Then  '如果是WEB版      '2017-08-26
                                Para2 = Split(Para1(12), "=")
                                NextUID = GetCodeUID(Para2(1).Replace("@@@", "=")) + ","
                                ExecNextNode(NextUID, Para, Para1, Str6, ID, FDID)   '新：传递人员ID
                            End If  '2017-08-26
                        End If
                    End If
                Else
                    'else 8
                    ClearCmdB()
                    If AUID = "" Then
                        CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID='" + Replace(UUID, "'", "''") + "',TDATE=" + GetDateTimeFormat() + " WHERE ID='" + Replace(FDID, "'", "''") + "'"
                    Else
                        CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID='" + Replace(AUID, "'", "''") + "',TDATE=" + GetDateTimeFormat() + ",AUID='" + Replace(UUID, "'", "''") + "',AUNAME='" + Replace(UserName, "'", "''") + "' WHERE ID='" + Replace(FDID, "'", "''") + "'"
                    End If
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    Dim Re As DbCommandExecuteResult = CmdB.Execute()
                    If Re.ErrMsg <> "" Then
                        C1MessageBox.Show(CType(Application.Current.Resources("C_Add069"), String) + Re.ErrMsg, MsgT3 + "E2073", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                        Return False
                    End If
                End If
            Next
        Else '没有下一处理节点
            ClearCmdB()
            If AUID = "" Then  '如果是起始步
                CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID='" + Replace(UUID, "'", "''") + "',TDATE=" + GetDateTimeFormat() + " WHERE ID='" + Replace(FDID, "'", "''") + "'"
            Else
                CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID='" + Replace(AUID, "'", "''") + "',TDATE=" + GetDateTimeFormat() + ",AUID='" + Replace(UUID, "'", "''") + "',AUNAME='" + Replace(UserName, "'", "''") + "' WHERE ID='" + Replace(FDID, "'", "''") + "'"
            End If
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            Dim Re As DbCommandExecuteResult = CmdB.Execute()
            If Re.ErrMsg <> "" Then
                C1MessageBox.Show(CType(Application.Current.Resources("C_Add069"), String) + Re.ErrMsg, MsgT3 + "E2074", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If
        End If
        Return True
    End Function

End Class
