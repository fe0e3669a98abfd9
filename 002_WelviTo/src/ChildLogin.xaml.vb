Imports C1.WPF
Imports System.Data.Wpf.Sqlite
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Windows
Imports System.Windows.Media.Imaging

Partial Public Class ChildLogin
    Inherits System.Windows.Controls.UserControl
    '主窗体
    Public W As C1.WPF.C1Window
    '软件顶图
    Public TopImg() As Byte
    '密码错误记录
    Public PassUser As String
    ''' <summary>
    ''' PassUser and PassBout count consecutive wrong passwords for one login name, and only while
    ''' the first character of UserLock is "1". The first failure for a name stores it and sets
    ''' PassBout to 0, and each further failure for the same name adds 1. Five wrong passwords in a
    ''' row therefore give 4, and the next attempt is refused before any query runs.
    ''' </summary>
    Public PassBout As Integer


    '初始化
    Private Sub ChildLogin_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        T_Ver.Text = GetVerInfo(1)
        T_LoginName.Focus()
        '设置窗体禁止关闭
        AddHandler W.Closing, Sub(s1, e1)
                                  ' Closing is cancelled unless W.Tag has been set, so the login
                                  ' window cannot be closed by the user. OKButton_Click sets W.Tag
                                  ' to "Y" just before W.Close, which makes a successful login the
                                  ' only way through. W must be assigned before Loaded fires, or
                                  ' this line fails.
                                  If s1.Tag Is Nothing Then
                                      e1.Cancel = True
                                  End If
                              End Sub
        '准备开始读取定制信息
        GetTopImg()
        ' GetCookie may fill both boxes from Config.txt, so a remembered user only has to press
        ' OK. The FRL shortcut button is prepared only when VerID is 3.
        GetCookie()
        If VerID = 3 Then
            GetFRL()
        End If
    End Sub

    '登陆按钮回调
    Private Sub OKButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        Dim KBErr As String
        Try
            KBErr = ""
            ' The button stays disabled while the check runs, and every exit path below turns it
            ' back on, including both Catch blocks.
            OKButton.IsEnabled = False
            ' UserName holds the typed login name only until a successful login overwrites it with
            ' the USERNAME column.
            UserName = T_LoginName.Text
            T_State.Text = ""
            '输入框非空验证
            If T_LoginName.Text = "" Then
                T_State.Text = Application.Current.Resources("C_Login010")
                OKButton.IsEnabled = True
                Exit Sub
            End If
            If T_Password.Password = "" Then
                T_State.Text = Application.Current.Resources("C_Login011")
                OKButton.IsEnabled = True
                Exit Sub
            End If
            '登录名非法字符验证
            If T_LoginName.Text.IndexOf("'") >= 0 Or T_LoginName.Text.IndexOf("=") >= 0 Or T_LoginName.Text.IndexOf("(") >= 0 Or T_LoginName.Text.IndexOf(")") >= 0 Or T_LoginName.Text.ToUpper.IndexOf(" OR ") >= 0 Then
                T_State.Text = Application.Current.Resources("C_Login027")
                OKButton.IsEnabled = True
                Exit Sub
            End If
            '如果开启锁定功能，超过3密码错误锁定用户
            If Left(UserLock, 1) = "1" And PassUser = T_LoginName.Text And PassBout >= 4 Then
                T_State.Text = Application.Current.Resources("C_Login023")
                OKButton.IsEnabled = True
                '发送锁定信息
                If PassBout = 4 Then
                    ClearCmdB()
                    With CmdB
                        .CommandText = "UPDATE SYS_USER SET USERLOCK='1' WHERE LOGINNAME='" & T_LoginName.Text & "'"
                        .CommandType = DbCommandType.Text
                        .ExecuteType = DbExecuteType.Reader
                    End With
                    CmdB.Execute()
                End If
                Exit Sub
            End If
            '软件验证错误提示
            If KBErr <> "" Then
                '评估超期提示
                If KBErr = "TrialTips" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Login012"), MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                Else
                    C1.WPF.C1MessageBox.Show(KBErr, MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Question)
                    '注册按钮为了系统管理员激活
                    If T_LoginName.Text = "admin" Or T_LoginName.Text = "kbrjzc" Then
                        RegButton.Visibility = Windows.Visibility.Visible
                    End If
                    OKButton.IsEnabled = True
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            OKButton.IsEnabled = True
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0056", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Exit Sub
        End Try
        '-----------登录验证------------
        Dim DS As DbCommandExecuteResult
        Try
            ClearCmdB()
            ' The result sets come back in statement order, and later code reads them by index.
            ' Index 0 is the schema version, 1 the user row, 2 the online sessions, 3 the company,
            ' 4 the lock state, 5 the subordinate departments and 6 the module groups. Index 6
            ' exists only when VerID is 3 and UserModule is set.
            SQL = "SELECT MAXID FROM SYS_SYSTEM WHERE SID=3;"
            If VerID = 3 Then
                ' USERPASS must equal Encrypt of the login name joined to the password, so the
                ' stored value depends on both strings. A disabled user (ISENABLE not '1') matches
                ' no row and is reported like a wrong password.
                SQL = SQL & "SELECT U.UUID,D.DID,U.USERNAME,U.LOGINNAME,U.ISGROUP,U.ISMANAGE,U.ISDESIGN,U.ISBULLETIN,U.ISANIMATION,U.USERMOBILE,U.USEREMAIL,U.CUSTOMTEXT1, U.CUSTOMTEXT2,U.CUSTOMTEXT3,U.CUSTOMTEXT4,U.CUSTOMTEXT5,U.CUSTOMINT1,U.CUSTOMINT2,U.CUSTOMDATE1,U.CUSTOMDATE2,U.MODULEWIDTH,U.TREEHEIGHT,U.SKIN,D.DEPTNUMBER,D.DEPTNAME,D.PID,U.ISRL,U.USERSOUND,D.DEPTCUSTOMTEXT1,D.DEPTCUSTOMTEXT2,D.DEPTCUSTOMTEXT3 FROM SYS_DEPT D INNER JOIN SYS_USER U ON D.DID = U.DID WHERE U.LOGINNAME='" & T_LoginName.Text & "' AND U.USERPASS='" & Encrypt(T_LoginName.Text & T_Password.Password, "") & "' AND U.ISENABLE='1';"
            ElseIf VerID = 1 Then
                ' This query differs from the VerID 3 one only in reading TREEWIDTH instead of
                ' MODULEWIDTH. The branch at 242 reads the matching column, and the error path at
                ' 409 reports a missing one.
                SQL = SQL & "SELECT U.UUID,D.DID,U.USERNAME,U.LOGINNAME,U.ISGROUP,U.ISMANAGE,U.ISDESIGN,U.ISBULLETIN,U.ISANIMATION,U.USERMOBILE,U.USEREMAIL,U.CUSTOMTEXT1,U.CUSTOMTEXT2,U.CUSTOMTEXT3,U.CUSTOMTEXT4,U.CUSTOMTEXT5,U.CUSTOMINT1,U.CUSTOMINT2,U.CUSTOMDATE1,U.CUSTOMDATE2,U.TREEWIDTH,U.TREEHEIGHT,U.SKIN,D.DEPTNUMBER,D.DEPTNAME,D.PID,U.ISRL,U.USERSOUND,D.DEPTCUSTOMTEXT1,D.DEPTCUSTOMTEXT2,D.DEPTCUSTOMTEXT3 FROM SYS_DEPT D INNER JOIN SYS_USER U ON D.DID = U.DID WHERE U.LOGINNAME='" & T_LoginName.Text & "' AND U.USERPASS='" & Encrypt(T_LoginName.Text & T_Password.Password, "") & "' AND U.ISENABLE='1';"
            End If
            '在线用户数
            SQL &= "SELECT UUID FROM SYS_ONLINE WHERE UUID IN (SELECT UUID FROM SYS_USER WHERE LOGINNAME = '" & T_LoginName.Text & "');"
            '企业名称
            SQL &= "SELECT DEPTNAME FROM SYS_DEPT WHERE PID='-1';"
            '用户锁定读取
            SQL &= "SELECT UUID,USERLOCK FROM SYS_USER WHERE LOGINNAME='" & T_LoginName.Text & "';"
            '获取下级部门信息
            SQL &= "WITH KBXJBM AS (SELECT DID,PID FROM SYS_DEPT WHERE DID=(SELECT DID FROM SYS_USER WHERE LOGINNAME='" & T_LoginName.Text & "') AND DID<>'91c8f637-37a4-4117-992a-d5c425418cd8' UNION ALL SELECT G.DID,G.PID FROM SYS_DEPT G JOIN KBXJBM ON KBXJBM.DID=G.PID) SELECT DISTINCT DID FROM KBXJBM;"
            '权限读取
            If VerID = 3 And UserModule = True Then
                ' The recursion climbs from each group the user belongs to up through its parents
                ' (KBUGP.PID = G.GID). It keeps the groups flagged ISMODULE '1' and orders them by
                ' GROUPNUMBER.
                SQL &= "WITH KBUGP AS (SELECT GID,PID,ISMODULE FROM SYS_VIEW_USER_GROUP WHERE LOGINNAME='" & T_LoginName.Text & "' UNION All SELECT G.GID,G.PID,G.ISMODULE FROM SYS_GROUP G JOIN KBUGP on KBUGP.PID=G.GID) SELECT GID,GROUPNAME,ICO FROM SYS_GROUP WHERE GID IN (SELECT DISTINCT GID FROM KBUGP WHERE ISMODULE = '1') ORDER BY GROUPNUMBER;"
            End If
            With CmdB
                .CommandText = SQL
                .CommandType = DbCommandType.Text
                .ExecuteType = DbExecuteType.Reader
            End With
            DS = CmdB.Execute
            '判断版本号
            If DS.ErrMsg = "" Then
                ' MAXID of the SID=3 row serves as the database schema version and must equal
                ' VerNum before login continues.
                Dim VN As Integer = DS.ReaderDataSet(0).Rows(0)("MAXID")
                If VN <> VerNum Then
                    Try
                        If VN < VerNum Then
                            '旧数据库提示升级
                            If IO.File.Exists("Data\update.json") = True Then
                                ' update.json holds a "product" array of objects, each mapping a
                                ' version-number property to an array of items with a "SQL" field.
                                ' For example, with VN 5 the properties "6" and "7" are queued and
                                ' "5" is skipped, all in file order inside one transaction. A
                                ' property name that is not a number makes CInt throw, which ends
                                ' at the Catch below.
                                Dim jsonOBJ As JObject = JsonConvert.DeserializeObject(System.IO.File.ReadAllText("Data\update.json"))
                                Dim jsonP As JArray = jsonOBJ("product")
                                ClearCmdB()
                                CmdB.CommandText = "1"
                                CmdB.CommandType = DbCommandType.Text
                                CmdB.ExecuteType = DbExecuteType.Transaction
                                For Index = 0 To jsonP.Count - 1
                                    Dim jsonPC As IEnumerable(Of JToken) = jsonP(Index).Children
                                    For Each jsonpCc As JProperty In jsonPC
                                        If CInt(jsonpCc.Name) > VN Then
                                            Dim jsonPa As JArray = jsonpCc.Value
                                            For Index2 = 0 To jsonPa.Count - 1
                                                Dim jsonD As JObject = jsonPa(Index2)
                                                Dim Content As New TransactionItem
                                                Content.CommandText = jsonD.Item("SQL").ToString
                                                CmdB.Transaction.Add(Content)
                                            Next
                                        End If
                                    Next
                                Next
                                Dim RC As DbCommandExecuteResult = CmdB.Execute
                                If RC.ErrMsg <> "" Then
                                    C1.WPF.C1MessageBox.Show(RC.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                                    OKButton.IsEnabled = True
                                    Exit Sub
                                End If
                                '成功则继续登陆
                                OKButton_Click(OKButton, New RoutedEventArgs)
                                Exit Sub
                            Else
                                C1.WPF.C1MessageBox.Show("升级文件不存在！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Question)
                                OKButton.IsEnabled = True
                                Exit Sub
                            End If
                        Else
                            '新数据库提示变更或不匹配
                            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Login025") & VN.ToString & Application.Current.Resources("C_Login026"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Question)
                            OKButton.IsEnabled = True
                            Exit Sub
                        End If
                    Catch ex As Exception
                        C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                        OKButton.IsEnabled = True
                        Exit Sub
                    End Try
                End If
                '专业版二次验证
                If VerID = 3 And Not T_LoginName.Text = "admin" Then
                    ClearCmdB()
                    CmdB.CommandText = "SELECT F_0 FROM T_0"
                    CmdB.CommandType = DbCommandType.Text
                    Dim RS As DbCommandExecuteResult = CmdB.Execute
                    If RS.ErrMsg <> "" Then
                        Dim ECode As String = GetErrorCode(RS.ErrMsg)
                    Else
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Key002"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Question)
                        OKButton.IsEnabled = True
                        Exit Sub
                    End If
                End If
                '版本验证通过，检测用户存在性
                Dim DTU As DataTable = DS.ReaderDataSet(1)
                '锁定信息
                If DS.ReaderDataSet(4).Rows.Count > 0 Then
                    If DS.ReaderDataSet(4).Rows(0)("USERLOCK") = True Then
                        OKButton.IsEnabled = True
                        T_State.Text = Application.Current.Resources("C_Login024")
                        Exit Sub
                    Else
                        UUID = DS.ReaderDataSet(4).Rows(0)("UUID")
                    End If
                End If

                '密码错误
                If DTU.Rows.Count = 0 Then
                    T_State.Text = Application.Current.Resources("C_Login014")
                    OKButton.IsEnabled = True
                    '记录锁定状态
                    If Left(UserLock, 1) = "1" Then
                        '连续两次密码错误
                        If PassUser = T_LoginName.Text Then
                            ' When UserLock ends in "0", the account with this one fixed UUID
                            ' never has its counter raised, so it never reaches the lock.
                            If Right(UserLock, 1) = "0" And UUID = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
                            Else
                                PassBout += 1
                            End If
                        Else
                            '第一次密码错误
                            PassUser = T_LoginName.Text
                            PassBout = 0
                        End If
                    End If
                    Exit Sub
                Else
                    UUID = DTU.Rows(0)("UUID")
                    ' Unless ISRL is true, a login name that already has a row in SYS_ONLINE is
                    ' refused.
                    If Not CBool(DTU.Rows(0)("ISRL")) Then
                        If DS.ReaderDataSet(2).Rows.Count > 0 Then
                            T_State.Text = Application.Current.Resources("C_Login015")
                            OKButton.IsEnabled = True
                            Exit Sub
                        End If
                    End If
                    UserName = DTU.Rows(0)("USERNAME")
                    UserLogin = DTU.Rows(0)("LOGINNAME")
                    UserManage = DTU.Rows(0)("ISMANAGE")
                    UserDesign = DTU.Rows(0)("ISDESIGN")
                    UserBulletin = DTU.Rows(0)("ISBULLETIN")
                    UserSound = DTU.Rows(0)("USERSOUND")
                    If VerID = 1 Then
                        UserWidth = DTU.Rows(0)("TREEWIDTH")
                    Else
                        ModuleWidth = DTU.Rows(0)("MODULEWIDTH")
                    End If
                    UserHeight = DTU.Rows(0)("TREEHEIGHT")
                    UserDeptID = DTU.Rows(0)("DID")
                    UserDeptName = DTU.Rows(0)("DEPTNAME")
                    SuperDeptID = DTU.Rows(0)("PID")
                    '填充手机号码
                    If DTU.Rows(0)("USERMOBILE") Is Nothing Then
                        UserMobile = ""
                    Else
                        UserMobile = DTU.Rows(0)("USERMOBILE").ToString
                    End If
                    '填充邮件地址
                    If DTU.Rows(0)("USEREMAIL") Is Nothing Then
                        UserMail = ""
                    Else
                        UserMail = DTU.Rows(0)("USEREMAIL").ToString
                    End If
                    '填充自定义信息
                    If DTU.Rows(0)("CUSTOMTEXT1") Is Nothing Then
                        UserCustomText1 = ""
                    Else
                        UserCustomText1 = DTU.Rows(0)("CUSTOMTEXT1").ToString
                    End If
                    If DTU.Rows(0)("CUSTOMTEXT2") Is Nothing Then
                        UserCustomText2 = ""
                    Else
                        UserCustomText2 = DTU.Rows(0)("CUSTOMTEXT2").ToString
                    End If
                    If DTU.Rows(0)("CUSTOMTEXT3") Is Nothing Then
                        UserCustomText3 = ""
                    Else
                        UserCustomText3 = DTU.Rows(0)("CUSTOMTEXT3").ToString
                    End If
                    If DTU.Rows(0)("CUSTOMTEXT4") Is Nothing Then
                        UserCustomText4 = ""
                    Else
                        UserCustomText4 = DTU.Rows(0)("CUSTOMTEXT4").ToString
                    End If
                    If DTU.Rows(0)("CUSTOMTEXT5") Is Nothing Then
                        UserCustomText5 = ""
                    Else
                        UserCustomText5 = DTU.Rows(0)("CUSTOMTEXT5").ToString
                    End If
                    If DTU.Rows(0)("CUSTOMINT1") Is Nothing Then
                        UserCustomInt1 = 0
                    Else
                        UserCustomInt1 = DTU.Rows(0)("CUSTOMINT1")
                    End If
                    If DTU.Rows(0)("CUSTOMINT2") Is Nothing Then
                        UserCustomInt2 = 0
                    Else
                        UserCustomInt2 = DTU.Rows(0)("CUSTOMINT2").ToString
                    End If
                    If DTU.Rows(0)("CUSTOMDATE1") Is Nothing Then
                        ' A missing custom date falls back to a fixed default date.
                        UserCustomDate1 = DateValue("1911-1-1")
                    Else
                        UserCustomDate1 = DTU.Rows(0)("CUSTOMDATE1")
                    End If
                    If DTU.Rows(0)("CUSTOMDATE2") Is Nothing Then
                        UserCustomDate2 = DateValue("1911-1-1")
                    Else
                        UserCustomDate2 = DTU.Rows(0)("CUSTOMDATE2")
                    End If
                    '填充部门自定义信息
                    If DTU.Rows(0)("DEPTCUSTOMTEXT1") Is Nothing Then
                        DeptCustomText1 = ""
                    Else
                        DeptCustomText1 = DTU.Rows(0)("DEPTCUSTOMTEXT1").ToString
                    End If
                    If DTU.Rows(0)("DEPTCUSTOMTEXT2") Is Nothing Then
                        DeptCustomText2 = ""
                    Else
                        DeptCustomText2 = DTU.Rows(0)("DEPTCUSTOMTEXT2").ToString
                    End If
                    If DTU.Rows(0)("DEPTCUSTOMTEXT3") Is Nothing Then
                        DeptCustomText3 = ""
                    Else
                        DeptCustomText3 = DTU.Rows(0)("DEPTCUSTOMTEXT3").ToString
                    End If
                    '写入企业信息
                    If DS.ReaderDataSet(3).Rows(0)("DEPTNAME") IsNot Nothing Then
                        Company = DS.ReaderDataSet(3).Rows(0)("DEPTNAME")
                    Else
                        Company = ""
                    End If
                    '组建下级部门ID
                    LowerDeptID = ""
                    Dim NJBM As Integer = DS.ReaderDataSet(5).Rows.Count
                    For JBM As Integer = 1 To NJBM
                        LowerDeptID &= "'" & DS.ReaderDataSet(5).Rows(JBM - 1)("DID").ToString & "',"
                    Next

                    ' Each DID is quoted and followed by a comma. The final 'NO' closes the list
                    ' and keeps it from being empty, so DIDs a and b give "'a','b','NO'", and a
                    ' user with no departments gets just "'NO'".
                    LowerDeptID &= "'NO'"
                    '载入皮肤
                    Dim Skin As String = DTU.Rows(0)("SKIN")
                    ' An empty SKIN keeps the current skin. Otherwise it is applied and saved.
                    If Skin <> "" Then
                        SetSkin(Skin)
                        WriteSkin(Skin)
                    End If

                    '设置帮助地址
                    If CustomHelp = "" Then
                        HelpUrl = "http://help.example:9373/"
                    Else
                        HelpUrl = CustomHelp
                    End If
                    '释放全局对象
                    DTU = Nothing
                    '记录用户登陆
                    UserLog(Application.Current.Resources("P_Login001"), "")
                    '记录Cookie
                    Try
                        Dim ConJOBJ As JObject = New JObject
                        ' When the box is checked, the login name and the separately encrypted
                        ' password are stored, and GetCookie decrypts them at the next start. When
                        ' it is unchecked, both keys are blanked but any other keys in Config.txt
                        ' are kept. The file is always rewritten in full.
                        If IsCookie.IsChecked = True Then
                            If Not FileIO.FileSystem.FileExists("Config.txt") Then
                                ConJOBJ.Add("LoginName", UserLogin)
                                ConJOBJ.Add("Password", Encrypt(T_Password.Password, ""))
                            Else
                                Dim ConTXT As String = FileIO.FileSystem.ReadAllText("Config.txt")
                                ConJOBJ = JsonConvert.DeserializeObject(ConTXT)
                                If ConJOBJ("LoginName") IsNot Nothing Then
                                    ConJOBJ("LoginName") = UserLogin
                                Else
                                    ConJOBJ.Add("LoginName", UserLogin)
                                End If
                                If ConJOBJ("Password") IsNot Nothing Then
                                    ConJOBJ("Password") = Encrypt(T_Password.Password, "")
                                Else
                                    ConJOBJ.Add("Password", Encrypt(T_Password.Password, ""))
                                End If
                            End If
                        Else
                            If FileIO.FileSystem.FileExists("Config.txt") Then
                                Dim ConTXT As String = FileIO.FileSystem.ReadAllText("Config.txt")
                                ConJOBJ = JsonConvert.DeserializeObject(ConTXT)
                                If ConJOBJ("LoginName") IsNot Nothing Then
                                    ConJOBJ("LoginName") = ""
                                End If
                                If ConJOBJ("Password") IsNot Nothing Then
                                    ConJOBJ("Password") = ""
                                End If
                            End If
                        End If
                        Dim ConJS As String = JsonConvert.SerializeObject(ConJOBJ)
                        FileIO.FileSystem.WriteAllText("Config.txt", ConJS, False)
                    Catch ex As Exception
                        ' A failure to write Config.txt only shows a message, and the login still
                        ' completes.
                        MessageBox.Show("记录配置文件失败！", MsgT3, MessageBoxButton.OK)
                    End Try
                End If
                '权限信息
                If VerID = 3 And DS.ReaderDataSet.Count >= 7 Then
                    Me.Tag = DS.ReaderDataSet(6)
                End If
                '释放全局对象
                DS.ReaderDataSet = Nothing
                DS = Nothing
                '完成
                OKButton.IsEnabled = True
                ' Setting W.Tag before Close lets the Closing handler added in ChildLogin_Loaded
                ' let the window close.
                W.Tag = "Y"
                W.Close()
            Else
                OKButton.IsEnabled = True
                DS.ErrMsg = GetErrorCode(DS.ErrMsg)
                ' GetErrorCode turns the raw error first. If the text names TREEWIDTH or
                ' MODULEWIDTH, that column is missing for this VerID and a specific message is
                ' shown.
                If InStr(DS.ErrMsg, "TREEWIDTH") > 0 Then
                    MessageBox.Show(Application.Current.Resources("C_Login016"), MsgT3, MessageBoxButton.OK)
                ElseIf InStr(DS.ErrMsg, "MODULEWIDTH") > 0 Then
                    MessageBox.Show(Application.Current.Resources("C_Login017"), MsgT3, MessageBoxButton.OK)
                Else
                    C1.WPF.C1MessageBox.Show(DS.ErrMsg, MsgT3 & "E0006", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                End If
            End If
        Catch ex As Exception
            OKButton.IsEnabled = True
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0006", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub

    '注册按钮
    Private Sub RegButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RegButton.Click
    End Sub

    '审批流一键执行
    Private Sub AddButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AddButton.Click
        ' GetFRL's Tag: RID, TEMPLATENAME, ISMAXWINDOW, WINDOWW, WINDOWH of the FRL template, whose
        ' form opens here for a new record (TYPE 1), sized as the template sets (900 x 600 when 0 x 0).
        Dim A() As String = Split(AddButton.Tag.ToString, ",")
        Dim C As New C1.WPF.C1Window
        Dim RV As New ReportView
        C.Style = Application.Current.Resources("C1WindowStyle")
        RV.TYPE = "1"
        RV.RID = A(0)
        RV.ID = ""
        RV.FDID = ""
        RV.JM = "1"
        RV.B_Close.Visibility = Visibility.Collapsed
        RV.W = C
        C.Content = RV
        ' The 900 x 600 default applies only when both sizes are zero. If just one is zero, the
        ' values are used as they are. For example, "R,Name,1,0,0" opens at 900 x 600 with a
        ' maximize button.
        C.Width = If(Val(A(3)) = 0 And Val(A(4)) = 0, 900, Val(A(3)))
        C.Height = If(Val(A(3)) = 0 And Val(A(4)) = 0, 600, Val(A(4)))
        ' ISMAXWINDOW counts as on for "True" in any letter case or for "1", and resizing follows
        ' the same flag.
        C.ShowMaximizeButton = A(2).ToUpper = "TRUE" Or A(2) = "1"
        C.IsResizable = C.ShowMaximizeButton
        C.ShowMinimizeButton = False
        C.Header = Application.Current.Resources("C_Report033") & "-" & A(1)
        C.CenterOnScreen()
        C.ShowModal()
    End Sub

    '退出按钮
    Private Sub CancelButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        ' End ends the program outright instead of closing W, so the Closing handler's Tag check
        ' never applies.
        Try
            End
        Catch ex As Exception
        End Try
    End Sub

    '登陆过渡
    Private Sub T_LoginName_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles T_LoginName.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then
            ' Enter in the name box only moves focus to the password box.
            T_Password.Focus()
        End If
    End Sub
    Private Sub T_Password_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles T_Password.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then
            ' Enter in the password box runs the same login path as the button, with the key event
            ' passed on as the routed event.
            OKButton_Click(sender, e)
        End If
    End Sub


    '读取软件顶图
    Private Sub GetTopImg()
        Try
            ' TopImg, when assigned before Loaded, takes the place of the packaged Top.png. The
            ' stream is set between BeginInit and EndInit, so the bytes are read when EndInit
            ' runs.
            If TopImg IsNot Nothing Then
                Dim bitmapImage As New BitmapImage()
                bitmapImage.BeginInit()
                bitmapImage.StreamSource = New IO.MemoryStream(TopImg)
                bitmapImage.EndInit()
                TopImage.Source = bitmapImage
            Else
                TopImage.Source = New BitmapImage(New Uri("/WelviTo;component/Oem/Top.png", UriKind.Relative))
            End If
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub

    '读取Cookie
    Private Sub GetCookie()
        Try
            Dim ConJOBJ As JObject = New JObject
            If FileIO.FileSystem.FileExists("Config.txt") Then
                Dim ConTXT As String = FileIO.FileSystem.ReadAllText("Config.txt")
                ConJOBJ = JsonConvert.DeserializeObject(ConTXT)
                '把用户名设置在登陆名中
                If ConJOBJ("LoginName") IsNot Nothing Then
                    T_LoginName.Text = ConJOBJ("LoginName")
                End If
                '把密码通过解密正确设置在密码中
                If ConJOBJ("Password") IsNot Nothing Then
                    ' An empty stored password is skipped and leaves IsCookie unchecked, which is
                    ' what an unchecked save at 385 writes.
                    If ConJOBJ("Password") <> "" Then
                        T_Password.Password = Decrypt(ConJOBJ("Password"), "")
                        IsCookie.IsChecked = True
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("读取配置文件失败！", MsgT3, MessageBoxButton.OK)
        End Try
    End Sub

    '审批流一键审批
    Private Sub GetFRL()
        ClearCmdB()
        ' The query has no ORDER BY, so when several templates have FRL '1', the database decides
        ' which row comes first.
        CmdB.CommandText = "SELECT RID,ADDNAME,TEMPLATENAME,ISMAXWINDOW,WINDOWW,WINDOWH FROM SYS_TEMPLATE WHERE FRL='1'"
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandType = DbCommandType.Text
        Dim ErrDS As DbCommandExecuteResult = CmdB.Execute()
        If ErrDS.ErrMsg = "" Then
            ' AddButton becomes visible only when a template is found. Its Tag is the comma-joined
            ' string that AddButton_Click splits by position, so the column order here must match
            ' the indexes used there.
            If ErrDS.ReaderResult.Rows.Count > 0 Then
                AddButton.Content = ErrDS.ReaderResult.Rows(0)("ADDNAME").ToString
                AddButton.Tag = ErrDS.ReaderResult.Rows(0)("RID").ToString & "," & ErrDS.ReaderResult.Rows(0)("TEMPLATENAME").ToString & "," & ErrDS.ReaderResult.Rows(0)("ISMAXWINDOW").ToString & "," & ErrDS.ReaderResult.Rows(0)("WINDOWW").ToString & "," & ErrDS.ReaderResult.Rows(0)("WINDOWH").ToString
                AddButton.Visibility = Windows.Visibility.Visible
            End If
        End If
        ErrDS.ReaderResult = Nothing
        ' A query error leaves the button hidden without any message. There is no Try here, so an
        ' exception raised by Execute reaches ChildLogin_Loaded.
        GC.Collect()
    End Sub

End Class
