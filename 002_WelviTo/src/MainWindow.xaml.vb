Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports Newtonsoft.Json.Linq

Public Class MainWindow
    '快报
    Dim HR As Boolean
    '正式系统
    Dim NV As Boolean
    Dim TopImg() As Byte
    ''' <summary>
    ''' ST holds the SYS_BASIS rows. TT holds the module data handed back on the login control's Tag.
    ''' </summary>
    Dim ST, TT As DataTable
    Dim NewTaskTimer As New DispatcherTimer

    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Encrypt("1.0,KBWX", "YOUR_ENCRYPTION_KEY")
        ' The database file is prepared before ConnDB opens a connection.
        If CreateDB() = False Then
            End
        End If

        GetSkin()
        GetMain()
        ' LoadMsg fills the message box titles used by every error dialog after it.
        LoadMsg()
        ConnDB()
        Try
            MTB = MinToolBar
            ClearCmdB()
            ' GetDateFormat supplies the expression for the RQ column. The first row's RQ becomes
            ' CurrentDate.
            SQL = "SELECT ID,TITLE,IMAGEDATA," & GetDateFormat() & " AS RQ FROM SYS_BASIS ORDER BY ID;"
            CmdB.CommandText = SQL
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim R = CmdB.Execute()
            If R.ErrMsg = "" Then
                ST = R.ReaderDataSet(0)
                ' An empty SYS_BASIS result throws here, and the Catch below reports it as E0038.
                CurrentDate = ST.Rows(0)("RQ")
                ' RB has to be set before LoadTitle, because LoadTitle opens the login dialog.
                RB = HomeBtn
                LoadTitle()
                ' Selects the home button and page before the login dialog covers the window.
                HomeBtn_Click(HomeBtn, New RoutedEventArgs)
            Else
                System.Windows.MessageBox.Show(GetErrorCode(R.ErrMsg), MsgT3 & "E0000", System.Windows.MessageBoxButton.OK)
            End If
            R.ReaderDataSet = Nothing
            R = Nothing

            GetNews(newse, newsl)
            GetKB()
        Catch ex As Exception
            ' A message containing "NotFound" is treated as the server being unreachable.
            If ex.Message.IndexOf("NotFound") <> -1 Then
                System.Windows.MessageBox.Show("连接不上服务器，请检查网络或者IIS是否启动！", MsgT3 & "E0038", System.Windows.MessageBoxButton.OK)
            Else
                System.Windows.MessageBox.Show(ex.Message, MsgT3 & "E0038", System.Windows.MessageBoxButton.OK)
            End If
        End Try
    End Sub
    Private Sub GetSkin()
        Try
            Dim jsonobj = New JObject()
            If FileIO.FileSystem.FileExists("Config.txt") Then
                jsonobj = Newtonsoft.Json.JsonConvert.DeserializeObject(FileIO.FileSystem.ReadAllText("Config.txt"))
                If jsonobj("Skin") IsNot Nothing AndAlso CStr(jsonobj("Skin")) <> "" Then
                    SetSkin(jsonobj("Skin"))
                End If
            End If
        Catch ex As Exception
            System.Windows.MessageBox.Show("读取配置文件失败！", MsgT3, System.Windows.MessageBoxButton.OK)
        End Try
    End Sub
    Private Sub GetMain()
        Try
            Dim jsonobj = New JObject()
            If FileIO.FileSystem.FileExists("Config.txt") Then
                jsonobj = Newtonsoft.Json.JsonConvert.DeserializeObject(FileIO.FileSystem.ReadAllText("Config.txt"))
                ' Both Width and Height must be stored. If either is missing, the window opens
                ' maximized.
                If jsonobj("Width") IsNot Nothing AndAlso CStr(jsonobj("Height")) <> "" Then
                    WindowState = WindowState.Normal
                    ' A stored size of 800x600 or smaller still switches the window to Normal. It
                    ' then keeps the XAML default of 800x600 and is not centred.
                    If CInt(jsonobj("Width")) > 800 AndAlso CInt(jsonobj("Height")) > 600 Then
                        Me.Width = CInt(jsonobj("Width"))
                        Me.Height = CInt(jsonobj("Height"))
                        CenterWindowOnScreen()
                    End If
                Else
                    WindowState = WindowState.Maximized
                End If
            End If
        Catch ex As Exception
            System.Windows.MessageBox.Show("读取配置文件失败！", MsgT3, System.Windows.MessageBoxButton.OK)
        End Try
    End Sub
    Private Sub CenterWindowOnScreen()
        Dim screenWidth As Double = System.Windows.SystemParameters.PrimaryScreenWidth
        Dim screenHeight As Double = System.Windows.SystemParameters.PrimaryScreenHeight
        Dim windowWidth As Double = Me.Width
        Dim windowHeight As Double = Me.Height
        ' Example: on a 1920x1080 screen a 1000x700 window gets Left 460 and Top 190.
        Me.Left = (screenWidth / 2) - (windowWidth / 2)
        Me.Top = (screenHeight / 2) - (windowHeight / 2)
    End Sub

    Private Sub LoadMsg()
        MsgT1 = CStr(Application.Current.Resources("C_Msg_TitleInfo"))
        MsgT2 = CStr(Application.Current.Resources("C_Msg_TitleWar"))
        MsgT3 = CStr(Application.Current.Resources("C_Msg_TitleErr"))
    End Sub

    Private Sub LoginShow()
        Dim C As New C1Window
        Dim CP As New ChildLogin
        ' The login dialog shows the image bytes taken from the ID 3 row.
        CP.TopImg = TopImg
        CP.W = C
        C.Style = Application.Current.Resources("C1WindowStyle")
        C.Header = CStr(Application.Current.Resources("P_Login001"))
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.IsDraggable = False
        C.IsResizable = False
        C.CenterOnScreen()
        C.Content = CP
        '启用用户管理情况下 管理员才看得到系统设置
        AddHandler C.Closed, Sub(sender As System.Object, e As System.EventArgs)
                                 ' Visibility 0 is Visible and 2 is Collapsed. Settings only
                                 ' appears when user management is on and the language is zh-Hans.
                                 If UserManage AndAlso SysLang = "zh-Hans" Then
                                     SettingsBtn.Visibility = Visibility.Visible
                                 Else
                                     SettingsBtn.Visibility = Visibility.Collapsed
                                 End If
                                 ' This runs after the modal login closes, so UserName and
                                 ' UserDeptName hold the values the login just set.
                                 CurrentUser.Text = UserName & "(" & UserDeptName & ")"
                                 DQYH = CurrentUser
                                 '检查是否有可用的快报
                                 If VerID > 2 And UserModule Then
                                     ' A non-Nothing Tag on the login control (its module groups)
                                     ' turns on the module tabs.
                                     If CP.Tag IsNot Nothing Then
                                         TT = CP.Tag
                                         LoadModule()
                                         M_Module.Visibility = Windows.Visibility.Visible
                                         ' The top margin of 26 matches the 26-high M_Module
                                         ' strip, so the frame sits below the tabs.
                                         MainFrame.Margin = New Thickness(0, 26, 0, 24)
                                         If UserDesign = True Then
                                             ReportBtn.Visibility = Windows.Visibility.Collapsed
                                             M_OTHER.Visibility = Windows.Visibility.Visible
                                         Else
                                             ReportBtn.Visibility = Windows.Visibility.Collapsed
                                             M_OTHER.Visibility = Windows.Visibility.Collapsed
                                         End If
                                     Else
                                         ReportBtn.Visibility = Windows.Visibility.Visible
                                     End If
                                 Else
                                     ReportBtn.Visibility = Windows.Visibility.Visible
                                 End If
                                 '检查无其他权限或者老版本保持首页
                                 If HR = False And UserModule Or HR = False And UserModule = False Then
                                     HomeBtn.IsChecked = True
                                     BannerSel(HomeBtn, 1)
                                     ' The fresh GUID query gives every login a distinct URI for
                                     ' the home page.
                                     MainFrame.Navigate(New Uri("/WelviTo;component/Home.xaml?" & System.Guid.NewGuid().ToString, UriKind.Relative))
                                 ElseIf HR = True Then
                                     ReportBtn.IsChecked = True
                                     BannerSel(ReportBtn, 1)
                                     MainFrame.Navigate(New Uri("/WelviTo;component/Report.xaml", UriKind.Relative))
                                 End If
                                 If TaskPop.Visibility = Visibility.Visible Then
                                     NewTaskPoll()
                                 End If
                             End Sub
        C.ShowModal()
    End Sub

    ''' <summary>
    ''' The new-task check: counts the user's pending tasks (NT=0) that the task list has not yet
    ''' marked read in SYS_FLOWREAD. With any, PopTip shows and NewTaskTimer makes TaskPop blink.
    ''' It reads through KBModule.Query, a command of its own, so a poll never replaces CmdB under
    ''' other code.
    ''' </summary>
    Private Sub NewTaskPoll()
        Dim T As DataTable = Query("SELECT COUNT(ID) FROM SYS_FLOWDETAIL WHERE UUID LIKE @TUID AND NT=0 AND ID NOT IN (SELECT FDID FROM SYS_FLOWREAD WHERE UUID=@UUID)",
                                   "@TUID", "%" & UUID & ",%", "@UUID", UUID)
        If T IsNot Nothing AndAlso T.Rows(0).Item(0) > 0 Then
            PopTip.Visibility = Windows.Visibility.Visible
            NewTaskTimer.Start()
        End If
    End Sub

    Private Sub LoadTitle()
        Try
            ' The loop counts from 1, so each row is read at i - 1.
            For i = 1 To ST.Rows.Count
                If ST.Rows(i - 1)("ID") = 1 Then
                    AppTitle.Text = ST.Rows(i - 1)("TITLE")
                    Me.Title = AppTitle.Text
                ElseIf ST.Rows(i - 1)("ID") = 2 Then
                    If VerID = 3 Then
                        If ST.Rows(i - 1)("IMAGEDATA") IsNot Nothing AndAlso Not IsDBNull(ST.Rows(i - 1)("IMAGEDATA")) Then
                            Dim ImgSource As New BitmapImage
                            Dim ImgData() As Byte
                            ImgData = CType(ST.Rows(i - 1)("IMAGEDATA"), Byte())
                            ImgSource.BeginInit()
                            ImgSource.StreamSource = New IO.MemoryStream(ImgData)
                            ImgSource.EndInit()
                            AppImage.Source = ImgSource
                            AppImage.Visibility = Visibility.Visible
                            AppTitle.Visibility = Visibility.Collapsed
                        Else
                            AppLogo.Visibility = Visibility.Visible
                        End If
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 3 Then
                    If ST.Rows(i - 1)("IMAGEDATA") IsNot Nothing AndAlso Not IsDBNull(ST.Rows(i - 1)("IMAGEDATA")) Then
                        TopImg = ST.Rows(i - 1)("IMAGEDATA")
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 4 Then
                    If ST.Rows(i - 1)("TITLE") IsNot Nothing Then
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 5 Then
                    ' A missing or empty ID 5 row, or one that fails to decrypt into at least two
                    ' comma-separated parts, ends the process at once.
                    If ST.Rows(i - 1)("TITLE") IsNot Nothing Then
                        If ST.Rows(i - 1)("TITLE") = "" Then
                            End
                        Else
                            Try
                                ' Decrypting uses the same key as the Encrypt call at startup.
                                Dim XM As String() = Decrypt(ST.Rows(i - 1)("TITLE"), "YOUR_ENCRYPTION_KEY").Split(",")
                                XmNum = XM(0)
                                XmName = XM(1)
                            Catch ex As Exception
                                End
                            End Try
                        End If
                    Else
                        End
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 6 Then
                    If ST.Rows(i - 1)("TITLE") IsNot Nothing Then
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 7 Then
                    ' HR decides where the user lands after login: the report page when True, the
                    ' home page otherwise.
                    If ST.Rows(i - 1)("TITLE") = "1" Then
                        HR = True
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 8 Then
                    If ST.Rows(i - 1)("TITLE") <> "" Then
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 11 Then
                    AppRemark.Text = ST.Rows(i - 1)("TITLE")
                ElseIf ST.Rows(i - 1)("ID") = 12 Then
                    ' When the flag is "1", the mail icon can blink and opens the task list.
                    ' Otherwise the icon is collapsed.
                    If ST.Rows(i - 1)("TITLE") = "1" Then
                        PTB = PopTip
                        ' Every 500 ms the icon flips between red and white. Tag records the
                        ' current colour: "1" is white, "2" is red.
                        NewTaskTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
                        AddHandler NewTaskTimer.Tick, New System.EventHandler(Sub(s1, e1)
                                                                                  If PTB.Visibility = Visibility.Visible Then
                                                                                      If TaskPop.Tag = "1" Then
                                                                                          TaskPop.Fill = New SolidColorBrush(Color.FromArgb(255, 255, 0, 0))
                                                                                          TaskPop.Tag = "2"
                                                                                      Else
                                                                                          TaskPop.Fill = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
                                                                                          TaskPop.Tag = "1"
                                                                                      End If
                                                                                  Else
                                                                                      ' The blinking stops as soon as the reminder tip is
                                                                                      ' no longer visible.
                                                                                      NewTaskTimer.Stop()
                                                                                  End If
                                                                              End Sub)
                        AddHandler TaskPop.MouseLeftButtonDown, Sub(s4, e4)
                                                                    ' Only one task list window is kept. A second click
                                                                    ' refreshes the existing one instead of opening
                                                                    ' another.
                                                                    If ChildTL Is Nothing Then
                                                                        PopTip.Visibility = Visibility.Collapsed '关闭信息提醒
                                                                        Dim F As New C1Window
                                                                        F.Style = Application.Current.Resources("C1WindowStyle")
                                                                        ChildTL = New ChildTaskList
                                                                        ChildTL.W = F
                                                                        F.Content = ChildTL
                                                                        F.Width = 900
                                                                        F.Height = 520
                                                                        F.ShowMaximizeButton = True
                                                                        F.ShowMinimizeButton = False
                                                                        F.IsResizable = True
                                                                        F.Header = CStr(Application.Current.Resources("C_HOME014"))
                                                                        F.CenterOnScreen()
                                                                        AddHandler F.Closed, Sub(s6, e6)
                                                                                                 ChildTL = Nothing
                                                                                             End Sub
                                                                        F.Show()
                                                                        NewTaskTimer.Stop()
                                                                    Else
                                                                        PopTip.Visibility = Visibility.Collapsed '关闭信息提醒
                                                                        NewTaskTimer.Stop()
                                                                        ChildTL.B_Refresh_Click(New Button, New RoutedEventArgs)
                                                                    End If
                                                                End Sub
                        Dim task As DispatcherTimer = New DispatcherTimer() With {
                                  .Interval = New TimeSpan(0, 0, 0, 30, 0)
                                 }
                        AddHandler task.Tick, New System.EventHandler(Sub(s2, e2)
                                                                          If UUID <> "" And TaskPop.Tag <> 3 Then
                                                                              NewTaskPoll()
                                                                          End If
                                                                      End Sub)
                        task.Start()
                    Else
                        TaskPop.Visibility = Visibility.Collapsed '隐藏提醒
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 14 Then
                    NV = True
                    ' DEMO and ONLINE are matched as substrings, so a TITLE may carry both.
                    If ST.Rows(i - 1)("TITLE").ToString.IndexOf("DEMO") <> -1 Then
                        UserDemo = True
                    End If
                    If ST.Rows(i - 1)("TITLE").ToString.IndexOf("ONLINE") <> -1 Then
                        KBOnline = True
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 15 Then
                    If ST.Rows(i - 1)("TITLE") = "1" Then
                        UserTaskAgent = True
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 16 Then
                    ' The module flag only takes effect under VerID 3.
                    If VerID = 3 And ST.Rows(i - 1)("TITLE") = "1" Then
                        UserModule = True
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 17 Then
                    PassLen = ST.Rows(i - 1)("TITLE")
                ElseIf ST.Rows(i - 1)("ID") = 18 Then
                    UserLock = ST.Rows(i - 1)("TITLE")
                ElseIf ST.Rows(i - 1)("ID") = 19 Then
                ElseIf ST.Rows(i - 1)("ID") = 20 Then
                    CustomHelp = ST.Rows(i - 1)("TITLE")
                ElseIf ST.Rows(i - 1)("ID") = 21 Then
                    ' TITLE has the form "zh|en". For example, "Guide|Help" gives "Guide" under
                    ' zh-Hans and "Help" under en. An empty part leaves the button text unchanged.
                    Dim A = Split(ST.Rows(i - 1)("TITLE"), "|")
                    If A.Length >= 1 AndAlso A(0) <> "" And SysLang = "zh-Hans" Then
                        HelpBtn.Content = A(0)
                    Else
                        If A.Length >= 2 AndAlso A(1) <> "" And SysLang = "en" Then
                            HelpBtn.Content = A(1)
                        End If
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 22 Then
                ElseIf ST.Rows(i - 1)("ID") = 23 Then
                    Dim A = Split(ST.Rows(i - 1)("TITLE"), "|")
                    If A.Length >= 1 AndAlso A(0) <> "" And SysLang = "zh-Hans" Then
                        ReportBtn.Content = A(0)
                    Else
                        If A.Length >= 2 AndAlso A(1) <> "" And SysLang = "en" Then
                            ReportBtn.Content = A(1)
                        End If
                    End If
                ElseIf ST.Rows(i - 1)("ID") = 24 Then
                End If
            Next
            ''检查系统版本号，检查是否有有效期
            If VerID = 2 And NV Then
                Dim a As String = CStr(Application.Current.Resources("C_Err005"))
                System.Windows.MessageBox.Show(a, MsgT3, System.Windows.MessageBoxButton.OK)
                Exit Sub
            End If
            If VerID = 3 And NV = False Then
                Dim a As String = CStr(Application.Current.Resources("C_Err006"))
                System.Windows.MessageBox.Show(a, MsgT3, System.Windows.MessageBoxButton.OK)
                Exit Sub
            End If
            LoginShow()

            Dim validate As DispatcherTimer = New DispatcherTimer() With {
                        .Interval = New TimeSpan(0, 0, 5, 0, 0)
                        }
            AddHandler validate.Tick, New System.EventHandler(Sub(s3, e3)
                                                                  If UUID <> "" Then
                                                                  End If
                                                              End Sub)
            validate.Start()

            GC.Collect()
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 & "E0040", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub button_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub

    Private Sub SysBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SettingsBtn.Click
        '取消报表选择
        If M_Module.Visibility = Visibility.Visible Then
            ' -1 clears the tab selection, so no module tab looks active while settings are shown.
            M_Module.SelectedIndex = -1
        End If
        BannerSel(sender, 1)
        MainFrame.Navigate(New Uri("/WelviTo;component/BasicSys.xaml", UriKind.Relative))
    End Sub
    Private Sub HomeBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles HomeBtn.Click
        BannerSel(sender, 1)
        MainFrame.Navigate(New Uri("/WelviTo;component/Home.xaml", UriKind.Relative))
        ' Index 0 is M_HOME. It is selected even while the tab strip is collapsed.
        M_Module.SelectedIndex = 0
    End Sub
    Private Sub ReportBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ReportBtn.Click
        '取消模块选择
        If M_Module.Visibility = Visibility.Visible Then
            M_Module.SelectedIndex = -1
        End If
        BannerSel(sender, 1)
        MainFrame.Navigate(New Uri("/WelviTo;component/Report.xaml", UriKind.Relative))
    End Sub
    Private Sub KeyBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles KeyBtn.Click
        BannerSel(sender, 1)
        Dim C As New C1Window
        Dim CP As New Password
        C.Style = Application.Current.Resources("C1WindowStyle")
        C.Header = CStr(Application.Current.Resources("C_Pass008"))
        CP.W = C
        CP.Width = 295
        CP.Height = 190
        C.Content = CP
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.IsResizable = False
        C.CenterOnScreen()
        C.ShowModal()
    End Sub
    Private Sub HelpBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles HelpBtn.Click
        BannerSel(sender, 1)
        If HelpUrl <> "" Then
            Try
                ' Process.Start opens HelpUrl with the system's default handler. A failure is
                ' ignored.
                System.Diagnostics.Process.Start(HelpUrl)
            Catch ex As Exception
            End Try
        End If
    End Sub
    Private Sub SkinBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SkinBtn.Click
        BannerSel(sender, 1)
        Dim C As New C1Window
        Dim CP As New BasicSkin
        C.Style = Application.Current.Resources("C1WindowStyle")
        CP.W = C
        CP.Width = 480
        CP.Height = 170
        C.Content = CP
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.IsResizable = False
        C.Header = CStr(Application.Current.Resources("P_Skin001"))
        C.CenterOnScreen()
        C.ShowModal()
    End Sub
    Private Sub AboutBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AboutBtn.Click
        BannerSel(sender, 1)
        Dim C As New C1Window
        Dim CP As New About
        C.Style = Application.Current.Resources("C1WindowStyle")
        C.Header = CStr(Application.Current.Resources("S_About"))
        CP.W = C
        C.Content = CP
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.IsResizable = False
        C.CenterOnScreen()
        C.ShowModal()
    End Sub
    Private Sub LogoutBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles LogoutBtn.Click
        BannerSel(sender, 1)
        C1MessageBox.Show(CStr(Application.Current.Resources("C_Exit_Message")), MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question,
                           Sub(a1 As MessageBoxResult)
                               Try
                                   ' 6 is MessageBoxResult.Yes. No and Cancel leave the
                                   ' application running.
                                   If a1 = 6 Then
                                       UserLog(CStr(Application.Current.Resources("S_SYS019")), "")
                                       ' The window size is written back only if Config.txt
                                       ' already exists. Any exception in this block is swallowed,
                                       ' and the application keeps running.
                                       If FileIO.FileSystem.FileExists("Config.txt") Then
                                           Dim jsonobj As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(FileIO.FileSystem.ReadAllText("Config.txt"))
                                           ' 2 is Maximized. Dropping the stored size makes the
                                           ' next start open maximized through GetMain.
                                           If WindowState = 2 Then
                                               jsonobj.Remove("Width")
                                               jsonobj.Remove("Height")
                                           Else
                                               jsonobj("Width") = Me.Width
                                               jsonobj("Height") = Me.Height
                                           End If
                                           FileIO.FileSystem.WriteAllText("Config.txt", Newtonsoft.Json.JsonConvert.SerializeObject(jsonobj), False)
                                       End If
                                       End
                                   End If
                               Catch ex As Exception
                               End Try
                           End Sub)
    End Sub
    Private Sub Home_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Home.MouseLeftButtonDown
        ' Only a UUID equal to this fixed value may open the home page settings. Everyone else
        ' gets a warning.
        If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
            C1MessageBox.Show(CStr(Application.Current.Resources("C_HOME008")), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim C As New C1Window
        Dim CP As New ChildHomeSet
        C.Style = Application.Current.Resources("C1WindowStyle")
        CP.W = C
        C.Content = CP
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.IsResizable = False
        C.Header = CStr(Application.Current.Resources("C_HOME007"))
        C.CenterOnScreen()
        C.ShowModal()
    End Sub

    Private Sub Desktop_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Desktop.MouseLeftButtonDown
        ' Shows the desktop: the main window goes to the taskbar.
        WindowState = WindowState.Minimized
    End Sub

    ''' <summary>
    ''' One tab per module group of TT (GID, GROUPNAME), between M_HOME and M_OTHER. The tabs of an
    ''' earlier login are dropped first.
    ''' </summary>
    Private Sub LoadModule()
        For i = M_Module.Items.Count To 1 Step -1
            If M_Module.Items(i - 1) IsNot M_HOME AndAlso M_Module.Items(i - 1) IsNot M_OTHER Then M_Module.Items.RemoveAt(i - 1)
        Next
        For i = 1 To TT.Rows.Count
            Dim MT As New C1TabItem
            MT.Header = TT.Rows(i - 1)("GROUPNAME").ToString
            MT.Tag = TT.Rows(i - 1)("GID").ToString
            M_Module.Items.Insert(M_Module.Items.IndexOf(M_OTHER), MT)
        Next
    End Sub

    ''' <summary>
    ''' M_HOME shows the home page; a module tab shows the report page rooted at its group (MGID),
    ''' M_OTHER the whole tree. No selection (-1, set by Settings and Report) navigates nothing.
    ''' </summary>
    Private Sub M_Module_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles M_Module.SelectionChanged
        Dim MT As C1TabItem = M_Module.SelectedItem
        If MT Is Nothing Then Exit Sub
        If MT Is M_HOME Then
            ' HomeBtn_Click selects M_HOME itself; RB is HomeBtn then, so it isn't run twice.
            If RB IsNot HomeBtn Then HomeBtn_Click(HomeBtn, New RoutedEventArgs)
        Else
            BannerSel(ReportBtn, 1)
            Dim P As New Report
            P.MGID = MT.Tag & ""
            MainFrame.Navigate(P)
        End If
    End Sub

    Private Sub Login_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Login.MouseLeftButtonDown
        ' The event is logged before the login dialog is shown again.
        UserLog(CStr(Application.Current.Resources("S_SYS018")), "")
        LoginShow()
    End Sub


    Private Sub newsl_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles newsl.MouseLeftButtonUp
        newsShow()
    End Sub
    Private Sub newsShow()
        ' Exactly one news item opens directly in a reader. Zero or several items open the news
        ' list.
        If NEWS.Count = 1 Then
            Dim id As String
            id = NEWS(0)("id")
            Dim T As New C1Window
            Dim P As New ChildPublish
            T.Style = Application.Current.Resources("C1WindowStyle")
            P.T = 4
            P.ID = id
            P.W = T
            T.Width = 680
            T.Height = 520
            T.Content = P
            T.ShowMaximizeButton = False
            T.ShowMinimizeButton = False
            T.Header = NEWS(0)("title")
            T.CenterOnScreen()
            T.ShowModal()
        Else
            Dim C As New C1Window
            Dim CP As New NewsW
            C.Style = Application.Current.Resources("C1WindowStyle")
            C.Header = CStr(Application.Current.Resources("S_News"))
            C.Content = CP
            C.ShowMaximizeButton = False
            C.ShowMinimizeButton = False
            C.IsResizable = False
            C.CenterOnScreen()
            C.ShowModal()
        End If
    End Sub
    Private Function CreateDB() As Boolean
        Try
            '创建数据库
            If File.Exists("Data\Db.txt") = False Then
                Dim targetDate As New DateTime(1970, 1, 1, 8, 0, 0)
                ' Example: 1000000 elapsed seconds give "1000000.db".
                Dim NS = Convert.ToInt32((Now - targetDate).TotalSeconds).ToString & ".db"
                Rename("Data\kbdb.db", "Data\" & NS)
                File.WriteAllText("Data\Db.txt", NS)
            End If
        Catch ex As Exception
            ' A failure is only shown. The function still returns True, so startup continues.
            MessageBox.Show(ex.Message, "错误", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return True
    End Function
End Class
