' Moves a workflow request past its current step by writing follow-on task rows and notification
' queue rows, then closing the step just handled. ExecNextNode reads the node type, a name prefix
' and an earlier request id from NodeProperty. It takes the execution mode from the last two
' characters of NodeProperty(13). For a "传递" node it first looks up the latest workflow row of
' that earlier request. It then queues one batch on the shared CmdB: either it appends NextFDID to
' an existing "会签" row and adds reminders, or it inserts one SYS_FLOWDETAIL row per assignee with
' reminders and, for transfers, a mirror task in the transferred workflow. A second batch, run
' only if the first reports no error, marks the NextFDID row as NT=2 with the handler and time.
#Region "  引入  "
Imports System
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports C1.WPF
Imports C1.WPF.C1Chart
Imports C1.WPF.DataGrid
Imports C1.WPF.PropertyGrid
Imports System.Data.Wpf.Sqlite
Imports Newtonsoft.Json
Imports System.Data.Wpf
Imports Norritia

#End Region

Partial Public Class ReportView
    Inherits UserControl
#Region "功能函数"

    ''' <summary>
    ''' 执行后续节点，包括分支处理
    ''' </summary>
    ''' <param name="NextUID">后续节点人员ID</param>
    ''' <param name="Nodes">节点属性数组：节点ID+节点名称</param>
    ''' <param name="NodeProperty">节点属性数组</param>
    ''' <param name="DP">参数：模块名称</param>
    ''' <param name="NextID">前一节点的任务ID</param>
    ''' <param name="NextFDID">前一节点的任务明细ID</param>
    Private Sub ExecNextNode(ByVal NextUID As String, ByVal Nodes() As String, ByVal NodeProperty() As String, ByVal DP As String, ByVal NextID As String, ByVal NextFDID As String)
        ' The server's clock, not the client's, supplies the SDATE of every task row inserted
        ' below, so all rows written by one call share the same start time.
        Dim SD As Date = CDate(KBModule.GetServerTime())
        ' Starts as a one-element array. "抢先" and "会签" keep the whole NextUID in element 0, and
        ' "并列" replaces it with one element per comma-separated id. If the mode matches none of
        ' the three, element 0 stays Nothing, which VB compares equal to "", so the insert loop
        ' adds no rows.
        Dim MySplit(0) As String '用于后续节点ID分割处理

        Dim NNTemp As String = ""
        Dim EXECMODE As String = ""
        ' In "会签" mode this holds the existing countersign row's id. In the insert loop it is
        ' overwritten with each newly generated row id, and that id then becomes the FDID of the
        ' reminders and the PID of the transfer mirror row.
        Dim UUID As String = "" '保存会签自身FDID
        Dim TransferFDID As String = "" '传递流程新增任务的ID
        Dim TransferFW As String = "" '被传递的工作流
        Dim TransferWFID As String = "" '被传递的工作流ID
        '获取节点以及下一节点ID
        Dim tmpSplit() As String
        Dim NT As String
        Dim NNF As String
        Dim RIDOld As String '被传递的申请ID

        ' Each NodeProperty entry is a "key=value" string, and only the text between the first and
        ' second "=" is taken. For example, "k=v" gives "v" and "k=v=w" also gives "v". An entry
        ' without "=" makes index 1 out of range and raises an exception.
        tmpSplit = Split(NodeProperty(0), "=")
        NT = tmpSplit(1)

        tmpSplit = Split(NodeProperty(1), "=")
        ' NNF is used only as the prefix of the mirror task's name in the transferred workflow.
        NNF = tmpSplit(1)

        tmpSplit = Split(NodeProperty(2), "=")
        ' RIDOld identifies the earlier request whose workflow receives the mirror task. It is
        ' also the RID stored on that mirror row.
        RIDOld = tmpSplit(1)

        '传递流程获得WFID
        If NT = "传递" Then
            ' Selects the row with the highest ID for RIDOld, so only the latest workflow record
            ' of that request is used. If the query fails or finds nothing, TransferFW stays ""
            ' and no mirror task is queued later.
            ClearCmdB()
            ' Single quotes in RIDOld are doubled so the value stays inside the SQL string
            ' literal.
            CmdB.CommandText = "SELECT WFID,FW FROM SYS_WORKFLOW WHERE RID='" & Replace(RIDOld, "'", "''") & "' AND ID=(SELECT MAX(ID) FROM SYS_WORKFLOW WHERE RID='" & Replace(RIDOld, "'", "''") & "')"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CR2 As DbCommandExecuteResult
            CR2 = CmdB.Execute
            If CR2.ErrMsg = "" Then
                If CR2.ReaderResult.Rows.Count > 0 Then
                    TransferWFID = CR2.ReaderResult.Rows(0)("WFID")
                    TransferFW = CR2.ReaderResult.Rows(0)("FW")
                End If

                ' The reader result is released as soon as the two values have been copied out.
                CR2.ReaderResult = Nothing
                CR2 = Nothing
            End If
        End If


        ' The mode is the last two characters of the entry, whatever its key. For example, "x=并列"
        ' gives "并列".
        EXECMODE = Right(NodeProperty(13), 2)
        If EXECMODE = "抢先" Then
            MySplit(0) = NextUID
        ElseIf EXECMODE = "并列" Then
            ' For example, "a,b," splits into "a", "b" and "". The empty last entry is skipped by
            ' the insert loop's <> "" test.
            MySplit = Split(NextUID, ",")
        ElseIf EXECMODE = "会签" Then
            ' The countersign mode keeps all assignees together. Its row id is looked up below so
            ' that the batch can extend that row instead of creating a new one.
            MySplit(0) = NextUID
            '获取自身的ID
            tmpSplit = Split(Nodes(1), "=")
            Dim NID As String
            Dim NIDTemp As String
            Dim IDDBResult As DbCommandExecuteResult
            NID = tmpSplit(1)
            ClearCmdB()
            ' This finds this node's open task row (NT < 2) within the current request, where RRID
            ' equals ID.
            CmdB.CommandText = "SELECT ID FROM SYS_FLOWDETAIL WHERE NID='" & Replace(NID, "'", "''") & "' AND RRID='" & Replace(ID, "'", "''") & "' AND NT<2"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            IDDBResult = CmdB.Execute
            ' If the query fails, UUID keeps "". If it succeeds without a row, NIDTemp is Nothing.
            ' In both cases the UUID <> "" test below is false, so the first countersigner of a
            ' node falls into the insert branch and creates the row that later countersigners
            ' extend.
            If IDDBResult.ErrMsg = "" Then
                If IDDBResult.ReaderResult.Rows.Count > 0 Then
                    NIDTemp = IDDBResult.ReaderResult.Rows(0)("ID")
                End If
                IDDBResult.ReaderResult = Nothing
                IDDBResult = Nothing
                UUID = NIDTemp
            End If
        End If
        ' The command object is reset and switched to transaction mode. The statements to run are
        ' the TransactionItem entries queued from here until Execute.
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        ' Appending uses the || string operator. For example, PID "p1" with NextFDID "p2" becomes
        ' "p1,p2", so the countersign row collects each prior task id that feeds it.
        If EXECMODE = "会签" And UUID <> "" Then
            Dim tmpT As New TransactionItem
            tmpT.CommandText = "UPDATE SYS_FLOWDETAIL SET PID = PID || ',' || @PID WHERE ID =@ID "
            tmpT.CommandType = DbCommandType.Text
            tmpT.Parameters.AddWithValue("@PID", NextFDID)
            tmpT.Parameters.AddWithValue("@ID", UUID)
            CmdB.Transaction.Add(tmpT)
            '增加会签任务代办
            '根据操作者邮箱,手机,ID增加会签任务提醒
            If NodeProperty.Length > 15 And VerID = 3 Then
                tmpSplit = Split(NodeProperty(15), "=")
                If tmpSplit(1) Then
                    ' Loops over each comma-separated id in NextUID. i2 runs from 1 to the element
                    ' count and indexes element i2-1, and empty ids are skipped.
                    Dim sp() As String = Split(NextUID, ",")
                    Dim i2, i3 As Integer
                    i3 = sp.Length - 0
                    For i2 = 1 To i3
                        If sp(i2 - 1) <> "" Then
                            '避免重复执行
                            'sp(i2-1) 这里的ID不是FDID而是UUID
                            tmpSplit = Split(Nodes(2), "=")
                            ' The subject is RName, a dash, the node name from Nodes(2), and DP in
                            ' parentheses. For example, "R", "N" and "D" give "R-N(D)".
                            NNTemp = RName & "-" & tmpSplit(1)
                            tmpT = New TransactionItem
                            ' Type 1 rows carry the user's email as DEST. The SELECT matches only
                            ' enabled users with a non-empty email, so an unknown or disabled id
                            ' adds no row instead of failing.
                            tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                               "SELECT NEWID(),@FDID,USEREMAIL,1,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND USEREMAIL <>'' AND ISENABLE = '1'"
                            tmpT.CommandType = DbCommandType.Text
                            tmpT.Parameters.AddWithValue("@FDID", UUID)
                            tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                            tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                            CmdB.Transaction.Add(tmpT)

                            tmpT = New TransactionItem
                            ' Same reminder for each user whose UUID appears as AUID in a
                            ' SYS_AGENTTASK row whose UUID is the assignee. A user with several
                            ' such rows gets several reminders.
                            tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                               "SELECT NEWID(),@FDID,USEREMAIL,1,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.USEREMAIL <>'' AND U.ISENABLE = '1'"
                            tmpT.CommandType = DbCommandType.Text
                            tmpT.Parameters.AddWithValue("@FDID", UUID)
                            tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                            tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                            CmdB.Transaction.Add(tmpT)
                        End If
                    Next
                End If
            End If
            ' Index 17 switches on type 2 reminders, whose DEST is the user's mobile number. These
            ' use the same per-assignee loop and the same two-query pattern as the email
            ' reminders.
            If NodeProperty.Length > 17 And VerID = 3 Then
                tmpSplit = Split(NodeProperty(17), "=")
                If tmpSplit(1) Then
                    Dim sp() As String = Split(NextUID, ",")
                    Dim i2, i3 As Integer
                    i3 = sp.Length - 0
                    For i2 = 1 To i3
                        If sp(i2 - 1) <> "" Then
                            tmpSplit = Split(Nodes(2), "=")
                            NNTemp = RName & "-" & tmpSplit(1)
                            tmpT = New TransactionItem

                            tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                               "SELECT NEWID(),@FDID,USERMOBILE,2,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND USERMOBILE <>'' AND ISENABLE = '1'"
                            tmpT.CommandType = DbCommandType.Text
                            tmpT.Parameters.AddWithValue("@FDID", UUID)
                            tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                            tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                            CmdB.Transaction.Add(tmpT)

                            tmpT = New TransactionItem ' 2023.08.28 该次提交优化 增加移动端代办获取逻辑
                            tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                               "SELECT NEWID(),@FDID,USERMOBILE,2,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.USERMOBILE <>'' AND U.ISENABLE = '1'"
                            tmpT.CommandType = DbCommandType.Text
                            tmpT.Parameters.AddWithValue("@FDID", UUID)
                            tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                            tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                            CmdB.Transaction.Add(tmpT)
                        End If
                    Next
                End If
            End If
            ' Index 18 switches on type 3 reminders. DEST is LOGINNAME, and only users with
            ' ISSYNC='1' qualify.
            If NodeProperty.Length > 18 And VerID = 3 Then
                tmpSplit = Split(NodeProperty(18), "=")
                If tmpSplit(1) Then '会签发起消息通知到钉钉
                    Dim sp() As String = Split(NextUID, ",")
                    Dim i2, i3 As Integer
                    i3 = sp.Length - 0
                    For i2 = 1 To i3
                        If sp(i2 - 1) <> "" Then
                            '避免重复执行
                            'sp(i2-1) 这里的ID不是FDID而是UUID
                            tmpSplit = Split(Nodes(2), "=")
                            NNTemp = RName & "-" & tmpSplit(1)
                            tmpT = New TransactionItem
                            tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                               "SELECT NEWID(),@FDID,LOGINNAME,3,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND ISENABLE = '1' AND ISSYNC='1'"
                            tmpT.CommandType = DbCommandType.Text
                            tmpT.Parameters.AddWithValue("@FDID", UUID)
                            tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                            tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                            CmdB.Transaction.Add(tmpT)

                            tmpT = New TransactionItem
                            tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                               "SELECT NEWID(),@FDID,LOGINNAME,3,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.ISENABLE = '1' AND U.ISSYNC='1'"
                            tmpT.CommandType = DbCommandType.Text
                            tmpT.Parameters.AddWithValue("@FDID", UUID)
                            tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                            tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                            CmdB.Transaction.Add(tmpT)
                        End If
                    Next
                End If
            End If
        Else
            ' Inserts one open task row for each non-empty assignee entry, followed by its
            ' reminders and, for transfers, a mirror row.
            Dim i1 As Integer '用于循环
            For i1 = 1 To MySplit.Length
                If MySplit(i1 - 1) <> "" Then
                    Dim tmpT As New TransactionItem
                    tmpT.CommandText = "INSERT INTO SYS_FLOWDETAIL(ID,WFID,NT,UUID,TUID,PUID,RID,RRID,NID,NN,PID,SDATE,DP,LUID,ISLOCK,ISUNDO,ISBACK,ISREDO,ISMAIL,EXECMODE,VALIDDAY,TRANSFERDATA,AUID,AUNAME,ISJK) " & _
                            " Values(@ID,@WFID,@NT,@UID,@TUID,@PUID,@RID,@RRID,@NID,@NN,@PID,@SDate,@DP,@LUID,@Islock,@IsUndo,@IsBack,@IsRedo,@IsMail,@EXECMODE,@VALIDDAY,'','','',@IsJK)"
                    tmpT.Parameters.Clear()
                    ' Each row gets a fresh GUID. UUID is reassigned here, so everything queued
                    ' later in this iteration refers to this row.
                    Dim newID As Guid = Guid.NewGuid
                    UUID = newID.ToString
                    tmpT.Parameters.AddWithValue("@ID", UUID)
                    tmpT.Parameters.AddWithValue("@WFID", WFID)
                    ' A "传递" row is stored with NT=2, the current user as TUID, and TDATE set
                    ' further down. The "NT<2" lookup earlier in this method does not match NT=2
                    ' rows. Other rows start at NT=0.
                    If NT = "传递" Then
                        tmpT.Parameters.AddWithValue("@NT", 2)
                        tmpT.Parameters.AddWithValue("@TUID", KBModule.UUID)
                    Else
                        tmpT.Parameters.AddWithValue("@NT", 0)
                        tmpT.Parameters.AddWithValue("@TUID", "")
                    End If
                    '提交到数据库的是下一节点操作人账号
                    If Right(MySplit(i1 - 1), 1) = "," Then
                        tmpT.Parameters.AddWithValue("@UID", MySplit(i1 - 1))
                    Else
                        tmpT.Parameters.AddWithValue("@UID", MySplit(i1 - 1) & ",")
                    End If
                    tmpT.Parameters.AddWithValue("@PUID", KBModule.UUID)
                    tmpT.Parameters.AddWithValue("@RID", RID)
                    ' RRID links the new row to NextID, the prior node's task id.
                    tmpT.Parameters.AddWithValue("@RRID", NextID)
                    tmpSplit = Split(Nodes(1), "=")
                    tmpT.Parameters.AddWithValue("@NID", tmpSplit(1))
                    tmpSplit = Split(Nodes(2), "=")
                    NNTemp = RName & "-" & tmpSplit(1)
                    tmpT.Parameters.AddWithValue("@NN", NNTemp)
                    tmpT.Parameters.AddWithValue("@PID", NextFDID)
                    tmpT.Parameters.AddWithValue("@SDate", SD)
                    tmpT.Parameters.AddWithValue("@DP", DP)
                    tmpT.Parameters.AddWithValue("@LUID", "")
                    tmpT.Parameters.AddWithValue("@Islock", False)
                    ' Indices 7, 8 and 9 are required, and each value must convert with CBool or
                    ' the call throws before anything is executed.
                    tmpSplit = Split(NodeProperty(7), "=")
                    tmpT.Parameters.AddWithValue("@IsUndo", CBool(tmpSplit(1)))
                    tmpSplit = Split(NodeProperty(8), "=")
                    tmpT.Parameters.AddWithValue("@IsBack", CBool(tmpSplit(1)))
                    tmpSplit = Split(NodeProperty(9), "=")
                    tmpT.Parameters.AddWithValue("@IsRedo", CBool(tmpSplit(1)))
                    '20210813 发邮件屬性
                    If NodeProperty.Length > 15 Then
                        tmpSplit = Split(NodeProperty(15), "=")
                        tmpT.Parameters.AddWithValue("@IsMail", CBool(tmpSplit(1)))
                    Else
                        tmpT.Parameters.AddWithValue("@IsMail", False)
                    End If
                    '20220411 回退至此-----------------start
                    If NodeProperty.Length > 18 Then
                        tmpSplit = Split(NodeProperty(18), "=")
                        tmpT.Parameters.AddWithValue("@IsJK", CBool(tmpSplit(1)))
                    Else
                        tmpT.Parameters.AddWithValue("@IsJK", False)
                    End If
                    '---------------------------------------end
                    If NodeProperty.Length > 16 Then
                        tmpSplit = Split(NodeProperty(16), "=")
                        tmpT.Parameters.AddWithValue("@VALIDDAY", CInt(tmpSplit(1)))
                    Else
                        tmpT.Parameters.AddWithValue("@VALIDDAY", 0)
                    End If
                    tmpT.Parameters.AddWithValue("@EXECMODE", EXECMODE)
                    CmdB.Transaction.Add(tmpT)
                    '传递流程，制作一条待阅任务
                    If NT = "传递" Then
                        ' Queued after the insert in the same batch, so TDATE is set by the
                        ' database clock on the row just added.
                        tmpT = New TransactionItem
                        tmpT.CommandText = "UPDATE SYS_FLOWDETAIL SET TDATE = GETDATE() WHERE ID=@ID"
                        tmpT.CommandType = DbCommandType.Text
                        tmpT.Parameters.AddWithValue("@ID", UUID)
                        CmdB.Transaction.Add(tmpT)
                    End If
                    'msg通知业务人员
                    If NodeProperty.Length > 15 And VerID = 3 Then
                        tmpSplit = Split(NodeProperty(15), "=")
                        If tmpSplit(1) Then '如果抢先,并列,会签节点
                            If EXECMODE = "抢先" Or EXECMODE = "会签" Then
                                Dim sp() As String = Split(NextUID, ",")
                                Dim i2, i3 As Integer
                                i3 = sp.Length - 0
                                For i2 = 1 To i3
                                    If sp(i1 - 1) <> "" Then
                                        tmpT = New TransactionItem
                                        tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                           "SELECT NEWID(),@FDID,USEREMAIL,1,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND USEREMAIL <>'' AND ISENABLE = '1'"
                                        tmpT.CommandType = DbCommandType.Text
                                        tmpT.Parameters.AddWithValue("@FDID", UUID)
                                        tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                        tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                                        CmdB.Transaction.Add(tmpT)
                                        tmpT = New TransactionItem
                                        tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                           "SELECT NEWID(),@FDID,USEREMAIL,1,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.USEREMAIL <>'' AND U.ISENABLE = '1'"
                                        tmpT.CommandType = DbCommandType.Text
                                        tmpT.Parameters.AddWithValue("@FDID", UUID)
                                        tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                        tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                                        CmdB.Transaction.Add(tmpT)
                                    End If
                                Next
                            ElseIf EXECMODE = "并列" Then
                                ' Both reminder queries use MySplit(i1 - 1), the assignee of the
                                ' row just inserted, with that row's id as FDID.
                                tmpT = New TransactionItem
                                tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                   "SELECT NEWID(),@FDID,USEREMAIL,1,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND USEREMAIL <>'' AND ISENABLE = '1'"
                                tmpT.CommandType = DbCommandType.Text
                                tmpT.Parameters.AddWithValue("@FDID", UUID)
                                tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                tmpT.Parameters.AddWithValue("@UUID", MySplit(i1 - 1))
                                CmdB.Transaction.Add(tmpT)
                                tmpT = New TransactionItem
                                tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                   "SELECT NEWID(),@FDID,USEREMAIL,1,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.USEREMAIL <>'' AND U.ISENABLE = '1'"
                                tmpT.CommandType = DbCommandType.Text
                                tmpT.Parameters.AddWithValue("@FDID", UUID)
                                tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                tmpT.Parameters.AddWithValue("@UUID", MySplit(i1 - 1))
                                CmdB.Transaction.Add(tmpT)
                            End If
                        End If
                    End If
                    ' Mobile-number reminders follow the same mode split as the email block above,
                    ' gated by index 17.
                    If NodeProperty.Length > 17 And VerID = 3 Then
                        tmpSplit = Split(NodeProperty(17), "=")
                        If tmpSplit(1) Then
                            If EXECMODE = "抢先" Or EXECMODE = "会签" Then
                                Dim sp() As String = Split(NextUID, ",")
                                Dim i2, i3 As Integer
                                i3 = sp.Length - 0
                                For i2 = 1 To i3
                                    If sp(i1 - 1) <> "" Then
                                        tmpT = New TransactionItem

                                        tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                           "SELECT NEWID(),@FDID,USERMOBILE,2,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND USERMOBILE <>'' AND ISENABLE = '1'"
                                        tmpT.CommandType = DbCommandType.Text
                                        tmpT.Parameters.AddWithValue("@FDID", UUID)
                                        tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                        tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                                        CmdB.Transaction.Add(tmpT)

                                        tmpT = New TransactionItem ' 2023.08.28 该次提交优化 增加移动端代办获取逻辑
                                        tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                           "SELECT NEWID(),@FDID,USERMOBILE,2,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.USERMOBILE <>'' AND U.ISENABLE = '1'"
                                        tmpT.CommandType = DbCommandType.Text
                                        tmpT.Parameters.AddWithValue("@FDID", UUID)
                                        tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                        tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                                        CmdB.Transaction.Add(tmpT)

                                    End If
                                Next
                            ElseIf EXECMODE = "并列" Then
                                tmpT = New TransactionItem
                                tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                   "SELECT NEWID(),@FDID,USERMOBILE,2,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND USERMOBILE <>'' AND ISENABLE = '1'"
                                tmpT.CommandType = DbCommandType.Text
                                tmpT.Parameters.AddWithValue("@FDID", UUID)
                                tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                tmpT.Parameters.AddWithValue("@UUID", MySplit(i1 - 1))
                                CmdB.Transaction.Add(tmpT)
                                tmpT = New TransactionItem
                                tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                   "SELECT NEWID(),@FDID,USERMOBILE,2,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.USERMOBILE <>'' AND U.ISENABLE = '1'"
                                tmpT.CommandType = DbCommandType.Text
                                tmpT.Parameters.AddWithValue("@FDID", UUID)
                                tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                tmpT.Parameters.AddWithValue("@UUID", MySplit(i1 - 1))
                                CmdB.Transaction.Add(tmpT)
                            End If
                        End If
                    End If
                    ' Login-name reminders follow the same mode split, gated by index 18. They are
                    ' limited to enabled users with ISSYNC='1'.
                    If NodeProperty.Length > 18 And VerID = 3 Then
                        tmpSplit = Split(NodeProperty(18), "=")
                        If tmpSplit(1) Then
                            If EXECMODE = "抢先" Or EXECMODE = "会签" Then

                                Dim sp() As String = Split(NextUID, ",")
                                Dim i2, i3 As Integer
                                i3 = sp.Length - 0
                                For i2 = 1 To i3
                                    If sp(i1 - 1) <> "" Then
                                        tmpT = New TransactionItem
                                        tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                           "SELECT NEWID(),@FDID,LOGINNAME,3,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND ISENABLE = '1' AND ISSYNC='1'"
                                        tmpT.CommandType = DbCommandType.Text
                                        tmpT.Parameters.AddWithValue("@FDID", UUID)
                                        tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                        tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                                        CmdB.Transaction.Add(tmpT)
                                        tmpT = New TransactionItem
                                        tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                           "SELECT NEWID(),@FDID,LOGINNAME,3,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.ISENABLE = '1' AND U.ISSYNC='1'"
                                        tmpT.CommandType = DbCommandType.Text
                                        tmpT.Parameters.AddWithValue("@FDID", UUID)
                                        tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                        tmpT.Parameters.AddWithValue("@UUID", sp(i2 - 1))
                                        CmdB.Transaction.Add(tmpT)
                                    End If
                                Next
                            ElseIf EXECMODE = "并列" Then
                                tmpT = New TransactionItem
                                tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                   "SELECT NEWID(),@FDID,LOGINNAME,3,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER WHERE UUID=@UUID AND ISENABLE = '1' AND ISSYNC='1'"
                                tmpT.CommandType = DbCommandType.Text
                                tmpT.Parameters.AddWithValue("@FDID", UUID)
                                tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                tmpT.Parameters.AddWithValue("@UUID", MySplit(i1 - 1))
                                CmdB.Transaction.Add(tmpT)
                                tmpT = New TransactionItem
                                tmpT.CommandText = "INSERT INTO SYS_AGENT(ID,FDID,DEST,TYPE,SUBJECT,RETRY,STATUS,MAILTITLE,GENERATETIME,SENDTIME) " & _
                                                   "SELECT NEWID(),@FDID,LOGINNAME,3,@SUBJECT,0,0,'',GETDATE(),'' FROM SYS_USER U,SYS_AGENTTASK A WHERE A.AUID = U.UUID AND A.UUID =@UUID AND U.ISENABLE = '1' AND U.ISSYNC='1'"
                                tmpT.CommandType = DbCommandType.Text
                                tmpT.Parameters.AddWithValue("@FDID", UUID)
                                tmpT.Parameters.AddWithValue("@SUBJECT", NNTemp & "(" & DP & ")")
                                tmpT.Parameters.AddWithValue("@UUID", MySplit(i1 - 1))
                                CmdB.Transaction.Add(tmpT)
                            End If
                        End If
                    End If
                    '如果设置传递流程,且当前流程是传递流程,则在传递对象待办中新增一条下一的任务 20230919
                    If NT = "传递" And TransferFW <> "" Then
                        ' The mirror row goes into TransferWFID under RIDOld with a fresh RRID and
                        ' NT=0. PID is this iteration's row id and TRANSFERDATA is ID. Its UID
                        ' uses the same trailing-comma rule as the main row.
                        tmpT = New TransactionItem
                        tmpT.CommandText = "INSERT INTO SYS_FLOWDETAIL(ID,WFID,NT,UUID,TUID,PUID,RID,RRID,NID,NN,PID,SDATE,DP,LUID,ISLOCK,ISUNDO,ISBACK,ISREDO,ISMAIL,EXECMODE,VALIDDAY,TRANSFERDATA,ISJK) " & _
                            " Values(@ID,@WFID,@NT,@UID,@TUID,@PUID,@RID,@RRID,@NID,@NN,@PID,@SDate,@DP,@LUID,@Islock,@IsUndo,@IsBack,@IsRedo,@IsMail,@EXECMODE,@VALIDDAY,@TRANSFERDATA,@IsJK)"
                        tmpT.Parameters.Clear()
                        Dim guid1 As Guid = Guid.NewGuid
                        TransferFDID = guid1.ToString
                        tmpT.Parameters.AddWithValue("@ID", TransferFDID)
                        tmpT.Parameters.AddWithValue("@WFID", TransferWFID)
                        tmpT.Parameters.AddWithValue("@NT", 0)
                        If Right(MySplit(i1 - 1), 1) = "," Then
                            tmpT.Parameters.AddWithValue("@UID", MySplit(i1 - 1))
                        Else
                            tmpT.Parameters.AddWithValue("@UID", MySplit(i1 - 1) & ",")
                        End If
                        tmpT.Parameters.AddWithValue("@TUID", "")
                        tmpT.Parameters.AddWithValue("@PUID", KBModule.UUID)
                        tmpT.Parameters.AddWithValue("@RID", RIDOld)
                        tmpT.Parameters.AddWithValue("@RRID", Guid.NewGuid().ToString)
                        '查询传递流程的节点信息
                        tmpSplit = Split(TransferFW, "|")
                        For i4 = 1 To tmpSplit.Length
                            If New WorkFlowEntry(tmpSplit(i4 - 1)).GetSetting(0) = "起始" Then
                                Dim tempSplit1() As String = Split(tmpSplit(i4 - 1), "▲")
                                Dim tmpSplit2 As String() '临时用一下，只为获取传递流程起始节点的ID和名称
                                tmpSplit2 = Split(tempSplit1(1), "=")
                                tmpT.Parameters.AddWithValue("@NID", tmpSplit2(1))
                                tmpSplit2 = Split(tempSplit1(2), "=")
                                ' The name is NNF, a dash, and the start node's name. For example,
                                ' "F" and "S" give "F-S".
                                NNTemp = NNF & "-" & tmpSplit2(1)
                                Exit For
                            End If
                        Next

                        tmpT.Parameters.AddWithValue("@NN", NNTemp)
                        tmpT.Parameters.AddWithValue("@PID", UUID)
                        tmpT.Parameters.AddWithValue("@SDate", SD)
                        tmpT.Parameters.AddWithValue("@DP", DP)
                        tmpT.Parameters.AddWithValue("@LUID", "")
                        tmpT.Parameters.AddWithValue("@Islock", False)
                        ' Unlike the main row, the mirror row does not read these flags from
                        ' NodeProperty. Undo, back and redo are fixed to True, mail and IsJK to
                        ' False, and the valid-day count to 0.
                        tmpT.Parameters.AddWithValue("@IsUndo", True)
                        tmpT.Parameters.AddWithValue("@IsBack", True)
                        tmpT.Parameters.AddWithValue("@IsRedo", True)
                        tmpT.Parameters.AddWithValue("@IsMail", False)
                        tmpT.Parameters.AddWithValue("@IsJK", False)
                        tmpT.Parameters.AddWithValue("@VALIDDAY", 0)
                        tmpT.Parameters.AddWithValue("@EXECMODE", EXECMODE)
                        tmpT.Parameters.AddWithValue("@TRANSFERDATA", ID) '当前流程状态ID
                        CmdB.Transaction.Add(tmpT)
                    End If

                End If
            Next
        End If
        Dim CR As DbCommandExecuteResult
        ' Runs everything queued since the reset as one transaction-type execution. On error the
        ' user sees resource C_Add068 with code E2071 and the method returns, so the task at
        ' NextFDID stays open.
        CR = CmdB.Execute

        If CR.ErrMsg <> "" Then
            C1MessageBox.Show(CType(Application.Current.Resources("C_Add068"), String) & CR.ErrMsg, KBModule.MsgT3 & "E2071", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If

        ' The second batch runs only after the first succeeded and closes the prior task row
        ' identified by NextFDID.
        ClearCmdB()
        CmdB.CommandText = "A"
        Dim tmpU As New TransactionItem
        ' With no AUID, the current user is the handler (TUID). Otherwise AUID is recorded as
        ' TUID, and the current user's id and UserName go into AUID and AUNAME.
        If AUID = "" Then
            ' The date expression returned by KBModule.GetDateTimeFormat is concatenated into the
            ' SQL text, not passed as a parameter.
            tmpU.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID=@TUID,TDATE=" & KBModule.GetDateTimeFormat() & " WHERE ID=@ID"
            tmpU.Parameters.AddWithValue("@TUID", KBModule.UUID)
        Else
            tmpU.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID=@TUID,TDATE=" & KBModule.GetDateTimeFormat() & ",AUID=@AUID,AUNAME=@AUNAME WHERE ID=@ID"
            tmpU.Parameters.AddWithValue("@TUID", AUID)
            tmpU.Parameters.AddWithValue("@AUID", KBModule.UUID)
            tmpU.Parameters.AddWithValue("@AUNAME", UserName)
        End If
        tmpU.CommandType = DbCommandType.Text
        tmpU.Parameters.AddWithValue("@ID", NextFDID)
        CmdB.Transaction.Add(tmpU)
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        Dim CR1 As DbCommandExecuteResult
        ' The first batch has already been committed by this point. A failure here shows resource
        ' C_Add069 with code E2072 while the new follow-on rows remain.
        CR1 = CmdB.Execute

        If CR1.ErrMsg <> "" Then
            C1MessageBox.Show(CType(Application.Current.Resources("C_Add069"), String) & CR1.ErrMsg, KBModule.MsgT3 & "E2072", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub
#End Region
End Class
