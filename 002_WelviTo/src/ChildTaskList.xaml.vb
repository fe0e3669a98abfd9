' Shows one user's workflow tasks in a grid, with five radio buttons to switch between lists, and
' lets the user open, view, withdraw, restore and unlock tasks. Every list change, tab change and
' refresh goes through LoadTask. LoadTask sends a single SQL batch: table 0 fills the grid, tables
' 1 to 4 give the counts shown on the other four buttons, and tables 5 and 6 drive the status line
' and the delegation tabs. SI keeps the grid selection across a refresh, and CRID/CRRID, when the
' opener sets them, narrow every query to one record. Withdraw, restore and unlock re-read the row
' from the database, update SYS_FLOWDETAIL and then call B_Refresh_Click.
Imports System.Windows
Imports System.Windows.Input

Public Class ChildTaskList
    ''' <summary>
    ''' W is the window hosting this control, and B_Close_Click closes it, so the opener must set
    ''' it. CRID, when not Nothing, limits every list and count to rows with RID = CRID. While R6 is
    ''' checked and CRRID is non-empty, the lists are also limited to RRID = CRRID. A non-empty
    ''' CRRID is also what makes R6 visible.
    ''' </summary>
    Public W As C1.WPF.C1Window, CRID As String, CRRID As String
    ''' <summary>
    ''' UUID is the logged-in user's id (KBModule). The SQL column SYS_FLOWDETAIL.UUID is a different
    ''' thing.
    ''' </summary>
    Private SI As Integer, Ds As System.Data.Wpf.Sqlite.DataTableCollection

    ''' <summary>
    ''' Removes itself first so the visibility rules and the first load run only once, even if the
    ''' control is loaded again. R6 is shown only when CRRID is non-empty, and every button rule
    ''' applies only under VerID 3.
    ''' </summary>
    Private Sub ChildTaskList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RemoveHandler Me.Loaded, AddressOf ChildTaskList_Loaded
        If VerID = 3 And UserTaskAgent Then B_Agent.Visibility = Windows.Visibility.Visible '按钮默认隐藏，非交办员状态下不可查看
        ' The all-users list R5 is shown for one hard-coded user id only. B_UnLock_Click lets the
        ' same id skip its lock-owner check.
        If VerID = 3 And UUID = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then R5.Visibility = Windows.Visibility.Visible '按钮默认隐藏，仅管理员状态可查看
        If VerID = 3 And CRRID <> "" Then R6.Visibility = Windows.Visibility.Visible '按钮默认隐藏,进入单个流程可以用

        ' The first load asks for NT=0 rows of the logged-in user. Which list's SQL is used
        ' depends on which radio button is checked at that moment.
        LoadTask(0, UUID)

    End Sub
    ''' <summary>
    ''' Type mapping used by every button: R1 and R5 ask for NT=0, R2 for NT=1, R3 and R4 for NT=2.
    ''' Once delegation tabs are shown, the selected tab's Tag, a user id, replaces the logged-in
    ''' id. Under VerID 3, grid column 9 is visible only while R3 or R4 is checked.
    ''' </summary>
    Private Sub R1_Checked(sender As Object, e As RoutedEventArgs) Handles R1.Checked
        If VerID = 3 Then GridTask.Columns(9).Visibility = Windows.Visibility.Collapsed
        If Not TabAgent.ShowSingleTab Then
            LoadTask(0, UUID)
        Else
            LoadTask(0, TabAgent.SelectedItem.Tag)
        End If
    End Sub

    Private Sub R2_Checked(sender As Object, e As RoutedEventArgs) Handles R2.Checked
        If VerID = 3 Then GridTask.Columns(9).Visibility = Windows.Visibility.Collapsed
        If Not TabAgent.ShowSingleTab Then
            LoadTask(1, UUID)
        Else
            LoadTask(1, TabAgent.SelectedItem.Tag)
        End If
    End Sub

    ''' <summary>
    ''' R3 and R4 pass the same Type 2. LoadTask tells them apart through R3.IsChecked and adds a
    ''' seven-day TDATE limit only for R3.
    ''' </summary>
    Private Sub R3_Checked(sender As Object, e As RoutedEventArgs) Handles R3.Checked
        If VerID = 3 Then GridTask.Columns(9).Visibility = Windows.Visibility.Visible
        If Not TabAgent.ShowSingleTab Then
            LoadTask(2, UUID)
        Else
            LoadTask(2, TabAgent.SelectedItem.Tag)
        End If
    End Sub

    Private Sub R4_Checked(sender As Object, e As RoutedEventArgs) Handles R4.Checked
        If VerID = 3 Then GridTask.Columns(9).Visibility = Windows.Visibility.Visible
        If Not TabAgent.ShowSingleTab Then
            LoadTask(2, UUID)
        Else
            LoadTask(2, TabAgent.SelectedItem.Tag)
        End If
    End Sub
    ''' <summary>
    ''' R5 also asks for NT=0, but its list query has no user condition, so NT=0 rows of every user
    ''' appear, limited only by CRID/CRRID.
    ''' </summary>
    Private Sub R5_Checked(sender As Object, e As RoutedEventArgs) Handles R5.Checked
        If VerID = 3 Then GridTask.Columns(9).Visibility = Windows.Visibility.Collapsed
        If Not TabAgent.ShowSingleTab Then
            LoadTask(0, UUID)
        Else
            LoadTask(0, TabAgent.SelectedItem.Tag)
        End If

    End Sub
    ''' <summary>
    ''' R6 switches the RRID narrowing on or off. Clicking it only repeats the current list's load,
    ''' so LoadTask picks up the new R6 state when it builds S2. Unlike B_Refresh_Click, it does not
    ''' save SI.
    ''' </summary>
    Private Sub R6_Click(sender As Object, e As RoutedEventArgs) Handles R6.Click
        If R1.IsChecked Then
            If Not TabAgent.ShowSingleTab Then
                LoadTask(0, UUID)
            Else
                LoadTask(0, TabAgent.SelectedItem.Tag)
            End If
        ElseIf R2.IsChecked Then
            If Not TabAgent.ShowSingleTab Then
                LoadTask(1, UUID)
            Else
                LoadTask(1, TabAgent.SelectedItem.Tag)
            End If
        ElseIf R3.IsChecked Then
            If Not TabAgent.ShowSingleTab Then
                LoadTask(2, UUID)
            Else
                LoadTask(2, TabAgent.SelectedItem.Tag)
            End If
        ElseIf R4.IsChecked Then
            If Not TabAgent.ShowSingleTab Then
                LoadTask(2, UUID)
            Else
                LoadTask(2, TabAgent.SelectedItem.Tag)
            End If
        ElseIf R5.IsChecked Then
            If Not TabAgent.ShowSingleTab Then
                LoadTask(0, UUID)
            Else
                LoadTask(0, TabAgent.SelectedItem.Tag)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Type goes into the NT filter of the grid query. TUID is the user whose list is shown: the
    ''' logged-in id, or a delegating user's id from a tab. All counts, the status line and the tabs
    ''' are rebuilt from the same batch, so they stay in step with the grid.
    ''' </summary>
    Private Sub LoadTask(Type As Integer, TUID As String)
        Dim S1 As String = "", S2 As String = ""
        ' Every value pasted inside a quoted SQL literal goes through SqlText, which doubles its
        ' single quotes.
        Dim QTUID As String = SqlText(TUID), QUid As String = SqlText(UUID)
        ' Example: CRID "7" and CRRID "9" with R6 checked give " AND RID = '7' AND RRID='9'". With
        ' R6 unchecked only the RID part is added. When CRID is Nothing, S2 stays empty and no
        ' scope applies.
        If CRID IsNot Nothing Then
            If CRRID <> "" AndAlso R6.IsChecked Then
                S2 = " AND RID = '" & SqlText(CRID) & "' AND RRID='" & SqlText(CRRID) & "'"
            Else
                S2 = " AND RID = '" & SqlText(CRID) & "' "
            End If
        End If

        ' With an empty UUID nothing happens: the grid keeps its old rows and no query is sent.
        If UUID <> "" Then
            ClearCmdB()
            GridTask.IsLoading = True
            GridTask.ItemsSource = Nothing
            ' S1 is set only when viewing another user's tab. It keeps just the rows whose AUID is
            ' the logged-in user. Example: tab tag X, logged-in id Y gives " AND AUID='Y' ". The
            ' NT=0 queries never use S1.
            If TUID <> UUID Then S1 = " AND AUID='" & QUid & "' "
            If R1.IsChecked Then
                ' The unread list matches TUID inside the comma-separated SYS_FLOWDETAIL.UUID
                ' column through the pattern '%id,%'. Example: the column "u1,u2," matches TUID
                ' u2. The four counts that follow belong, in order, to R2, R3 (done in the last
                ' seven days), R4 (all done) and R5 (all users' NT=0).
                SQL = "SELECT ID,RID,RRID,CONVERT(VARCHAR(100), SDATE,20) AS SDATE,CONVERT(VARCHAR(100), TDATE,20) AS TDATE,DP,USERNAME,NN,ISUNDO,ISREDO,NID,BACKREMARK,'' AS AGENTUSER FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.UUID LIKE '%" & QTUID & ",%' AND  NT=" & Type.ToString & S2 & " ORDER BY SDATE DESC;" '过滤流程
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=1" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=2 AND TDATE >= DATEADD(d,-7,GETDATE())" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=2" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE NT=0" & S2 & ";"
            ElseIf R2.IsChecked Then
                ' The read and done lists match TUID exactly. In every branch, tables 1 to 4 hold
                ' the counts of the other buttons in R1 to R5 order, skipping the checked button.
                SQL = "SELECT ID,RID,RRID,CONVERT(VARCHAR(100), SDATE,20) AS SDATE,CONVERT(VARCHAR(100), TDATE,20) AS TDATE,DP,USERNAME,NN,ISUNDO,ISREDO,NID,BACKREMARK,'' AS AGENTUSER FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=" & Type.ToString & S1 & S2 & " ORDER BY SDATE DESC;"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.UUID LIKE '%" & QTUID & ",%' AND  NT=0" & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=2 AND TDATE >= DATEADD(d,-7,GETDATE())" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=2" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE NT=0" & S2 & ";"

            ElseIf R3.IsChecked Then
                ' DATEADD(d,-7,GETDATE()) keeps rows closed within the last seven days, measured
                ' on the database server's clock. The done and R5 lists fill AGENTUSER from
                ' AUNAME, while R1 and R2 return an empty string for it.
                SQL = "SELECT ID,RID,RRID,CONVERT(VARCHAR(100), SDATE,20) AS SDATE,CONVERT(VARCHAR(100), TDATE,20) AS TDATE,DP,USERNAME,NN,ISUNDO,ISREDO,NID,BACKREMARK,AUNAME AS AGENTUSER FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=" & Type.ToString & S1 & S2 & " AND TDATE >= DATEADD(d,-7,GETDATE()) ORDER BY SDATE DESC;"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.UUID LIKE '%" & QTUID & ",%' AND  NT=0" & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=1" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=2" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE NT=0" & S2 & ";"
            ElseIf R4.IsChecked Then
                SQL = "SELECT ID,RID,RRID,CONVERT(VARCHAR(100), SDATE,20) AS SDATE,CONVERT(VARCHAR(100), TDATE,20) AS TDATE,DP,USERNAME,NN,ISUNDO,ISREDO,NID,BACKREMARK,AUNAME AS AGENTUSER FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=" & Type.ToString & S1 & S2 & " ORDER BY SDATE DESC;"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.UUID LIKE '%" & QTUID & ",%' AND  NT=0" & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=1" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=2 AND TDATE >= DATEADD(d,-7,GETDATE())" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE NT=0" & S2 & ";"
            ElseIf R5.IsChecked Then
                ' No user condition at all: any NT=0 row within the S2 scope is listed.
                SQL = "SELECT ID,RID,RRID,CONVERT(VARCHAR(100), SDATE,20) AS SDATE,CONVERT(VARCHAR(100), TDATE,20) AS TDATE,DP,USERNAME,NN,ISUNDO,ISREDO,NID,BACKREMARK,AUNAME AS AGENTUSER FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE " & " NT=" & Type.ToString & S2 & " ORDER BY SDATE DESC;"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.UUID LIKE '%" & QTUID & ",%' AND  NT=0" & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=1" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=2 AND TDATE >= DATEADD(d,-7,GETDATE())" & S1 & S2 & ";"
                SQL &= "SELECT COUNT(ID) FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_FLOWDETAIL.PUID=SYS_USER.UUID WHERE SYS_FLOWDETAIL.TUID = '" & QTUID & "' AND  NT=2" & S1 & S2 & ";"
            End If

            ' The queries after the fifth always use the logged-in id, not TUID. Table 5 lists
            ' users joined through SYS_AGENTTASK.AUID where SYS_AGENTTASK.UUID is the logged-in
            ' user. The last SELECT lists users whose SYS_AGENTTASK rows name the logged-in user
            ' as AUID with TYPE=1, together with NTC, and the code reads it as table 6.
            SQL &= "SELECT U.USERNAME FROM SYS_AGENTTASK A,SYS_USER U WHERE A.AUID = U.UUID AND A.UUID='" & QUid & "';"
            If VerID = 3 Then SQL &= "EXEC KBTaskUpdate '" & QUid & "';" '当前用户激活所有交办的任务
            SQL &= "SELECT U.UUID,U.USERNAME,A.NTC FROM SYS_AGENTTASK A LEFT JOIN SYS_USER U ON A.UUID=U.UUID WHERE A.AUID='" & QUid & "' AND TYPE=1"
            CmdB.CommandText = SQL
            CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.Reader
            CmdB.CommandType = Wpf.Sqlite.DbCommandType.Text
            ' In Reader mode each SELECT of the batch becomes one table of ReaderDataSet. If
            ' ErrMsg is set, no label, tab or read mark is updated; only the error is shown.
            Dim CmdR As Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            If CmdR.ErrMsg = "" Then
                Ds = CmdR.ReaderDataSet
                CmdR.ReaderDataSet = Nothing : CmdR = Nothing : GC.Collect()
                GridTask.ItemsSource = Ds.Item(0).Rows
                ' Example: SI=4 with 3 rows leaves the default selection. SI=-1 (nothing selected)
                ' passes the test and sets SelectedIndex to -1.
                If SI < Ds.Item(0).Rows.Count Then GridTask.SelectedIndex = SI '设置选择哪行
                ' When table 5 has rows, the status line adds the first value of table 4, which is
                ' whichever count fills that slot for the checked button. Otherwise it shows only
                ' the list size.
                If VerID = 3 And Ds.Item(5).Rows.Count > 0 Then '显示待办数量,消息待办
                    T_State.Text = Application.Current.Resources("C_TASK028") & ":" & Ds.Item(0).Rows.Count.ToString & Application.Current.Resources("C_TASK029") & Ds.Item(4).Rows(0).Item(0).ToString & Application.Current.Resources("C_TASK030")
                Else
                    T_State.Text = Application.Current.Resources("C_TASK028") & ":" & Ds.Item(0).Rows.Count.ToString & Application.Current.Resources("C_TASK031")
                End If

                ' The checked button shows the grid's row count, and the others take tables 1 to
                ' 4. Example: with R3 checked, R1 gets table 1, R2 gets table 2, R4 gets table 3
                ' and R5 gets table 4.
                If R1.IsChecked Then
                    R1.Content = Application.Current.Resources("P_TASK016") & "(" & Ds.Item(0).Rows.Count.ToString & ")"
                    R2.Content = Application.Current.Resources("P_TASK017") & "(" & Ds.Item(1).Rows(0).Item(0).ToString & ")"
                    R3.Content = Application.Current.Resources("P_TASK018") & "(" & Ds.Item(2).Rows(0).Item(0).ToString & ")"
                    R4.Content = Application.Current.Resources("P_TASK019") & "(" & Ds.Item(3).Rows(0).Item(0).ToString & ")"
                    R5.Content = Application.Current.Resources("P_TASK028") & "(" & Ds.Item(4).Rows(0).Item(0).ToString & ")" '管理员
                    '=======================处理交办==========================
                    If Ds.Item(6).Rows.Count > 0 And VerID = 3 And UUID = TUID Then
                        ' Tabs are built only for the unread list of the logged-in user under
                        ' VerID 3, and only when table 6 has rows. Later loads with fewer
                        ' delegations leave existing tabs in place. ShowSingleTab=True is what
                        ' makes every handler switch to the selected tab's Tag.
                        TabAgent.ShowSingleTab = True : TabAgent.Height = 60 : LayoutRoot.RowDefinitions(0).Height = New GridLength(60)
                        ' The selection handler is detached while the items are cleared and
                        ' re-added, so building the tabs does not start reloads.
                        RemoveHandler TabAgent.SelectionChanged, AddressOf TabAgent_SelectionChanged : TabAgent.Items.Clear()
                        ' The first tab is tagged with the logged-in id. The loop then adds one
                        ' tab per row of table 6, headed "name(NTC)". Example: two delegating
                        ' users give three tabs.
                        Dim MyT As New C1.WPF.C1TabItem With {.Tag = UUID, .Header = Application.Current.Resources("P_TASK001")}
                        TabAgent.Items.Add(MyT)
                        For I As Integer = 1 To Ds.Item(6).Rows.Count
                            MyT = New C1.WPF.C1TabItem With {.Tag = Ds.Item(6).Rows(I - 1).Item("UUID"), .Header = Ds.Item(6).Rows(I - 1).Item("USERNAME") + "(" + Ds.Item(6).Rows(I - 1).Item("NTC").ToString + ")"}
                            TabAgent.Items.Add(MyT)
                        Next
                        AddHandler TabAgent.SelectionChanged, AddressOf TabAgent_SelectionChanged
                    End If
                    '=====================================================
                ElseIf R2.IsChecked Then
                    R1.Content = Application.Current.Resources("P_TASK016") & "(" & Ds.Item(1).Rows(0).Item(0).ToString & ")"
                    R2.Content = Application.Current.Resources("P_TASK017") & "(" & Ds.Item(0).Rows.Count.ToString & ")"
                    R3.Content = Application.Current.Resources("P_TASK018") & "(" & Ds.Item(2).Rows(0).Item(0).ToString & ")"
                    R4.Content = Application.Current.Resources("P_TASK019") & "(" & Ds.Item(3).Rows(0).Item(0).ToString & ")"
                    R5.Content = Application.Current.Resources("P_TASK028") & "(" & Ds.Item(4).Rows(0).Item(0).ToString & ")"
                ElseIf R3.IsChecked Then
                    R1.Content = Application.Current.Resources("P_TASK016") & "(" & Ds.Item(1).Rows(0).Item(0).ToString & ")"
                    R2.Content = Application.Current.Resources("P_TASK017") & "(" & Ds.Item(2).Rows(0).Item(0).ToString & ")"
                    R3.Content = Application.Current.Resources("P_TASK018") & "(" & Ds.Item(0).Rows.Count.ToString & ")"
                    R4.Content = Application.Current.Resources("P_TASK019") & "(" & Ds.Item(3).Rows(0).Item(0).ToString & ")"
                    R5.Content = Application.Current.Resources("P_TASK028") & "(" & Ds.Item(4).Rows(0).Item(0).ToString & ")"

                ElseIf R4.IsChecked Then
                    R1.Content = Application.Current.Resources("P_TASK016") & "(" & Ds.Item(1).Rows(0).Item(0).ToString & ")"
                    R2.Content = Application.Current.Resources("P_TASK017") & "(" & Ds.Item(2).Rows(0).Item(0).ToString & ")"
                    R3.Content = Application.Current.Resources("P_TASK018") & "(" & Ds.Item(3).Rows(0).Item(0).ToString & ")"
                    R4.Content = Application.Current.Resources("P_TASK019") & "(" & Ds.Item(0).Rows.Count.ToString & ")"
                    R5.Content = Application.Current.Resources("P_TASK028") & "(" & Ds.Item(4).Rows(0).Item(0).ToString & ")"
                ElseIf R5.IsChecked Then
                    R1.Content = Application.Current.Resources("P_TASK016") & "(" & Ds.Item(1).Rows(0).Item(0).ToString & ")"
                    R2.Content = Application.Current.Resources("P_TASK017") & "(" & Ds.Item(2).Rows(0).Item(0).ToString & ")"
                    R3.Content = Application.Current.Resources("P_TASK018") & "(" & Ds.Item(3).Rows(0).Item(0).ToString & ")"
                    R4.Content = Application.Current.Resources("P_TASK019") & "(" & Ds.Item(4).Rows(0).Item(0).ToString & ")"
                    R5.Content = Application.Current.Resources("P_TASK028") & "(" & Ds.Item(0).Rows.Count.ToString & ")"
                End If
                ' Type 0 covers both R1 and R5. Each listed row gets a SYS_FLOWREAD row for the
                ' logged-in user, even on another user's tab, and the IF NOT EXISTS check skips
                ' pairs already present. All inserts go in one transaction and run after the
                ' labels are set, so the counts shown reflect the state before marking.
                If Type = 0 Then '当调取未读时
                    ClearCmdB()
                    CmdB.CommandText = "A"
                    CmdB.CommandType = Wpf.Sqlite.DbCommandType.Text
                    CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.Transaction
                    ' IDs come from the grid rows just bound, so the marked rows are exactly the
                    ' ones displayed.
                    For I As Integer = 1 To GridTask.Rows.Count
                        Dim DT As New Wpf.Sqlite.TransactionItem With {.CommandType = Wpf.Sqlite.DbCommandType.Text, .CommandText = "IF NOT EXISTS(SELECT UUID FROM SYS_FLOWREAD WHERE UUID='" + QUid + "' AND FDID='" + SqlText(GridTask.Rows(I - 1).DataItem("ID")) + "') " & "INSERT INTO SYS_FLOWREAD(UUID,FDID) VALUES('" + QUid + "','" + SqlText(GridTask.Rows(I - 1).DataItem("ID")) + "')"}
                        CmdB.Transaction.Add(DT)
                    Next
                    CmdB.Execute()
                End If
            Else
                C1.WPF.C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
            ' Reached on both the success and the error path, so the grid never stays in loading
            ' state after a query.
            GridTask.IsLoading = False
        End If
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, and each ' becomes '' so the value
    ''' stays inside a quoted SQL literal. Example: a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlText(Value As Object) As String
        Return Convert.ToString(Value).Replace("'", "''")
    End Function

    '======================处理任务==============================
    Private Sub GridTask_LoadedRowPresenter(sender As Object, e As C1.WPF.DataGrid.DataGridRowEventArgs) Handles GridTask.LoadedRowPresenter
        ' Removing before adding keeps a row presenter from holding the handler twice when the
        ' grid loads it again.
        RemoveHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf TaskPresenter_MouseLeftButtonDown
        AddHandler e.Row.Presenter.MouseLeftButtonDown, AddressOf TaskPresenter_MouseLeftButtonDown
    End Sub
    ''' <summary>
    ''' A double-click in the unread or read list opens the task for handling. In the other lists it
    ''' opens the read-only view.
    ''' </summary>
    Private Sub TaskPresenter_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            If R1.IsChecked = True Or R2.IsChecked = True Then '未读或者已读状态下的双击查看
                EditTask()
            Else '=================已经办理的任务查看=====================
                B_View_Click(sender, New RoutedEventArgs())
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handling is refused in both done lists and in R5. The selection is checked only after those
    ''' list rules.
    ''' </summary>
    Private Sub B_Handle_Click(sender As Object, e As RoutedEventArgs) Handles B_Handle.Click
        If R3.IsChecked = True Or R4.IsChecked = True Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK032"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        ElseIf R5.IsChecked Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK057"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        ElseIf GridTask.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK033"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        Else
            EditTask()
        End If
    End Sub
    Private Sub EditTask()
        ' The home page's task routine: checks, node lock and the task window. The list reloads
        ' when that window closes.
        Home.EditTask(GridTask.SelectedItem, Sub() B_Refresh_Click(B_Refresh, New RoutedEventArgs()))
    End Sub
#Region "恢复、撤销"
    ''' <summary>
    ''' Splits FlowText at "|" and lazily returns each piece containing TJ. Example: "a-b|b-c|c-d"
    ''' with TJ "b" yields "a-b" and "b-c".
    ''' </summary>
    Private Function GetNodeLink(TJ As String, FlowText As String) As IEnumerable(Of String)
        Return Split(FlowText, "|").Where(Function(NodeLink) NodeLink.Contains(TJ))
    End Function
    ''' <summary>
    ''' Writes LockType into ISLOCK and records the logged-in user as LUID on row FDID. The
    ''' execution result is not checked.
    ''' </summary>
    Private Sub UpdateNodeLock(LockType As String, FDID As String)
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET ISLOCK='" & SqlText(LockType) & "',LUID='" & SqlText(UUID) & "' WHERE ID='" & SqlText(FDID) & "'"
        CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.NonQuery
        CmdB.Execute()
    End Sub

    ''' <summary>
    ''' Checks run in this order: a selected row, then not the R5 list, then the row's ISUNDO flag.
    ''' Only after all three does the confirmation ask, and UndoNode receives the dialog's answer.
    ''' </summary>
    Private Sub B_Undo_Click(sender As Object, e As RoutedEventArgs) Handles B_Undo.Click
        If GridTask.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK034"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        ElseIf R5.IsChecked Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK058"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        ElseIf GridTask.SelectedItem.Item("ISUNDO") = False Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK035"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        Else
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK036"), MsgT1, C1.WPF.C1MessageBoxButton.YesNo, C1.WPF.C1MessageBoxIcon.Question, Sub(M As Integer) UndoNode(M))
        End If
    End Sub
    ''' <summary>
    ''' Withdraws the selected pending task (Type is the answer, 6 = Yes): it is closed without
    ''' being passed on and moves to the done list of the current user, where B_Redo restores it.
    ''' A task that is done, or that someone holds open, is refused.
    ''' </summary>
    Private Sub UndoNode(Type As Integer)
        If Type <> MessageBoxResult.Yes Then Exit Sub
        ' The ID is taken when the dialog answers, so it is the row selected at that moment.
        Dim FDID As String = GridTask.SelectedItem.Item("ID").ToString
        ClearCmdB()
        ' The row is read again from the database, because the grid holds its state from the last
        ' load and may no longer match.
        CmdB.CommandText = "SELECT NT,ISLOCK,USERNAME FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_USER.UUID = SYS_FLOWDETAIL.LUID WHERE ID=@ID"
        CmdB.Parameters.AddWithValue("@ID", FDID)
        CmdB.CommandType = Wpf.Sqlite.DbCommandType.Text
        CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.Reader
        Dim CmdR As Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
        If CmdR.ErrMsg <> "" Then
            C1.WPF.C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Exit Sub
        ElseIf CmdR.ReaderResult.Rows.Count = 0 Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK054"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        ElseIf CmdR.ReaderResult.Rows(0).Item("NT") = 2 Then
            C1.WPF.C1MessageBox.Show("已办任务不能撤销！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        ElseIf CmdR.ReaderResult.Rows(0).Item("ISLOCK") = True Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME021") & CmdR.ReaderResult.Rows(0).Item("USERNAME").ToString & Application.Current.Resources("C_HOME022"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ClearCmdB()
        ' Closing sets NT=2, makes the logged-in user TUID and stamps TDATE with the SQL
        ' expression from GetDateTimeFormat. Because of that TUID, the task then appears in this
        ' user's done lists.
        CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=2,TUID=@TUID,TDATE=" & GetDateTimeFormat() & " WHERE ID=@ID"
        CmdB.Parameters.AddWithValue("@TUID", UUID)
        CmdB.Parameters.AddWithValue("@ID", FDID)
        CmdB.CommandType = Wpf.Sqlite.DbCommandType.Text
        CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.NonQuery
        CmdR = CmdB.Execute()
        If CmdR.ErrMsg = "" Then
            C1.WPF.C1MessageBox.Show("撤销成功！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            ' The refresh keeps the selection index and reloads the current list, so the withdrawn
            ' row leaves the grid.
            B_Refresh_Click(B_Refresh, New RoutedEventArgs())
        Else
            C1.WPF.C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Restoring is allowed only in the done lists: not in R1 or R2, not in R5, and only when the
    ''' row's ISREDO flag is set. The confirmation then calls RedoNode.
    ''' </summary>
    Private Sub B_Redo_Click(sender As Object, e As RoutedEventArgs) Handles B_Redo.Click
        If GridTask.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK041"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        ElseIf R1.IsChecked Or R2.IsChecked Then '未读已读状态下不能恢复
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK042"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        ElseIf R5.IsChecked Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK059"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        ElseIf GridTask.SelectedItem.Item("ISREDO") = False Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK043"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        Else
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK044"), MsgT1, C1.WPF.C1MessageBoxButton.YesNo, C1.WPF.C1MessageBoxIcon.Question, AddressOf RedoNode)
        End If
    End Sub
    ''' <summary>
    ''' Restores the selected done task (Type is the answer, 6 = Yes) to the read list of the user
    ''' who closed it. Only a task nothing was passed on from (a withdrawn one, or the last step of
    ''' a flow) can be restored; PID is matched as in Home.EditTask.
    ''' </summary>
    Private Sub RedoNode(Type As Integer)
        If Type <> MessageBoxResult.Yes Then Exit Sub
        Dim FDID As String = GridTask.SelectedItem.Item("ID").ToString
        ClearCmdB()
        ' Any row whose PID contains this ID counts as a next step, and even one such row blocks
        ' the restore.
        CmdB.CommandText = "SELECT COUNT(ID) FROM SYS_FLOWDETAIL WHERE PID LIKE @PID"
        CmdB.Parameters.AddWithValue("@PID", "%" & FDID & "%")
        CmdB.CommandType = Wpf.Sqlite.DbCommandType.Text
        CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.Reader
        Dim CmdR As Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
        If CmdR.ErrMsg <> "" Then
            C1.WPF.C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Exit Sub
        ElseIf CmdR.ReaderResult.Rows(0).Item(0) > 0 Then
            C1.WPF.C1MessageBox.Show("该任务已流转到下一步，不能恢复！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ClearCmdB()
        ' The NT=2 guard leaves a row that is no longer done untouched, and in that case no error
        ' is raised. TUID is not changed, so the row reappears in the read list of whoever closed
        ' it.
        CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET NT=1,TDATE=NULL WHERE ID=@ID AND NT=2"
        CmdB.Parameters.AddWithValue("@ID", FDID)
        CmdB.CommandType = Wpf.Sqlite.DbCommandType.Text
        CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.NonQuery
        CmdR = CmdB.Execute()
        If CmdR.ErrMsg = "" Then
            C1.WPF.C1MessageBox.Show("恢复成功！", MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            B_Refresh_Click(B_Refresh, New RoutedEventArgs())
        Else
            C1.WPF.C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
    End Sub
#End Region

#Region "解锁"
    ''' <summary>
    ''' Unlocking is refused in the done lists, but R5 is allowed. The lock state is read fresh from
    ''' SYS_FLOWDETAIL, together with the locking user's name and id.
    ''' </summary>
    Private Sub B_UnLock_Click(sender As Object, e As RoutedEventArgs) Handles B_UnLock.Click
        If R3.IsChecked = True Or R4.IsChecked = True Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK048"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        ElseIf GridTask.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK049"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        Else '查询当前节点是否锁定
            Dim IsL As Boolean = False, U As String = "", T2 As String = "", S As String = ""
            T2 = GridTask.SelectedItem.Item("ID").ToString
            ClearCmdB()
            CmdB.CommandText = "SELECT ISLOCK,USERNAME,LUID FROM SYS_FLOWDETAIL LEFT JOIN SYS_USER ON SYS_USER.UUID = SYS_FLOWDETAIL.LUID WHERE ID='" & SqlText(T2) & "'"
            CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.Reader
            CmdB.CommandType = Wpf.Sqlite.DbCommandType.Text
            Dim CmdR As Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
            If CmdR.ErrMsg = "" Then
                If CmdR.ReaderResult.Rows.Count > 0 Then
                    IsL = CmdR.ReaderResult.Rows(0).Item("ISLOCK")
                    U = CmdR.ReaderResult.Rows(0).Item("USERNAME")
                    S = CmdR.ReaderResult.Rows(0).Item("LUID")
                    If Not IsL Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK050"), MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information) '如果当前节点没有被锁定
                        Exit Sub
                    Else '如果当前节点已锁定
                        ' Only the user who holds the lock, or the one hard-coded id, may clear
                        ' it. Example: locked by X, with Y logged in (not that id), shows X's name
                        ' and stops.
                        If IsL And S <> UUID And UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
                            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME021") & U & Application.Current.Resources("C_TASK052"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning) '锁定与解锁必须是一个人
                            Exit Sub
                        Else '当前节点锁定状态为True
                            ClearCmdB()
                            ' Clearing writes ISLOCK='0' and an empty LUID. The grid is not
                            ' reloaded afterwards.
                            CmdB.CommandText = "UPDATE SYS_FLOWDETAIL SET ISLOCK='0',LUID='' WHERE ID='" & SqlText(T2) & "'"
                            CmdB.CommandType = Wpf.Sqlite.DbCommandType.Text
                            CmdB.ExecuteType = Wpf.Sqlite.DbExecuteType.NonQuery
                            CmdR = CmdB.Execute()
                            If CmdR.ErrMsg = "" Then
                                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK053"), MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                            Else
                                C1.WPF.C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                            End If
                        End If
                    End If
                Else
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_TASK054"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                End If
            Else
                C1.WPF.C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
            ' Releases the read result on every path that does not exit early.
            CmdR.ReaderResult = Nothing : GC.Collect()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Opens the flow's progress window modally for the selected row's RRID, with its own window
    ''' passed in so it can close itself.
    ''' </summary>
    Private Sub B_Prog_Click(sender As Object, e As RoutedEventArgs) Handles B_Prog.Click
        If GridTask.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_HOME015"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        Else
            Dim W As New C1.WPF.C1Window, MyP As New ChildProgress
            W.Style = Application.Current.Resources("C1WindowStyle")
            MyP.RRID = GridTask.SelectedItem.Item("RRID").ToString
            MyP.W = W
            W.Content = MyP
            W.ShowMaximizeButton = True : W.ShowMinimizeButton = False
            W.Header = (Application.Current.Resources("C_HOME016"))
            W.CenterOnScreen()
            W.ShowModal()
        End If
    End Sub
    '==========================结束====================================
    Private Sub B_View_Click(sender As Object, e As RoutedEventArgs) Handles B_View.Click
        ' Shows the selected task's record read-only (ReportView TYPE 3); its node is not locked.
        If GridTask.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show("请先选择要查看的任务！", MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
        Else
            ' Type "3" asks Home.OpenTask for the view mode, and the callback reloads this list
            ' when that window is done.
            Home.OpenTask("3", CStr(Application.Current.Resources("C_Add053")), GridTask.SelectedItem, Sub() B_Refresh_Click(B_Refresh, New RoutedEventArgs()))
        End If
    End Sub

    ''' <summary>
    ''' Saves the selected index first, so the reload can restore it through SI. R3 and R4 both fall
    ''' to the last branch and load NT=2 rows. The method is public, and EditTask and B_View_Click
    ''' pass it as their reload callback.
    ''' </summary>
    Public Sub B_Refresh_Click(sender As Object, e As RoutedEventArgs) Handles B_Refresh.Click
        SI = GridTask.SelectedIndex
        If R1.IsChecked Then
            If Not TabAgent.ShowSingleTab Then
                LoadTask(0, UUID)
            Else
                LoadTask(0, TabAgent.SelectedItem.Tag)
            End If
        ElseIf R2.IsChecked Then
            If Not TabAgent.ShowSingleTab Then
                LoadTask(1, UUID)
            Else
                LoadTask(1, TabAgent.SelectedItem.Tag)
            End If
        ElseIf R5.IsChecked Then
            If Not TabAgent.ShowSingleTab Then
                LoadTask(0, UUID)
            Else
                LoadTask(0, TabAgent.SelectedItem.Tag)
            End If
        Else
            If Not TabAgent.ShowSingleTab Then
                LoadTask(2, UUID)
            Else
                LoadTask(2, TabAgent.SelectedItem.Tag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs W to have been set by whoever created this control.
    ''' </summary>
    Private Sub B_Close_Click(sender As Object, e As RoutedEventArgs) Handles B_Close.Click
        W.Close()
    End Sub


    '=====================任务交办====================================
    Private Sub B_Agent_Click(sender As Object, e As RoutedEventArgs) Handles B_Agent.Click
        ' Opens the task delegation window modally. It is made non-resizable by copying the
        ' ShowMaximizeButton value, which is False.
        Dim W As New C1.WPF.C1Window, MyP As New ChildTaskAgent
        W.Style = Application.Current.Resources("C1WindowStyle")
        MyP.W = W
        W.Content = MyP
        W.CenterOnScreen()
        W.ShowMaximizeButton = False : W.ShowMinimizeButton = False : W.IsActive = True : W.IsResizable = W.ShowMaximizeButton
        W.Header = (Application.Current.Resources("C_TASK056"))
        W.ShowModal()
    End Sub

    ''' <summary>
    ''' Reloads the current list for the chosen tab's user id. It uses the Tag directly, because
    ''' this event only matters once tabs exist. The Type mapping is the same as in B_Refresh_Click.
    ''' </summary>
    Private Sub TabAgent_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles TabAgent.SelectionChanged
        If R1.IsChecked Then
            LoadTask(0, TabAgent.SelectedItem.Tag)
        ElseIf R2.IsChecked Then
            LoadTask(1, TabAgent.SelectedItem.Tag)
        ElseIf R5.IsChecked Then
            LoadTask(0, TabAgent.SelectedItem.Tag)
        Else
            LoadTask(2, TabAgent.SelectedItem.Tag)
        End If

    End Sub
End Class
