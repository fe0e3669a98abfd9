' Builds the report-template tree from the SYS_GROUP and SYS_VIEW_TEMPLATE tables of the shared
' dataset, loads the matching view when a template node is selected, and fills an extension menu
' whose items run configured SQL. BuildingGroup recurses through groups and calls BuildingTemp for
' each group's templates, and BuildingGroupView later prunes empty groups. Each node's Tag is an
' ID plus a one-letter type suffix (G, S, T, O or C), and each template's TextBlock Tag holds a
' comma list of window settings that PartingTree reads by position. The ILC flag gates selection:
' while it is False, SelectionChanging cancels every new selection. Extension items run
' ExtendVerify before ExtendExec when a verify query exists, and both share the SQL and CmdB
' fields.
Imports C1.WPF
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports Norritia.WPF.Flow
Imports Newtonsoft.Json


Partial Public Class Report
    Inherits System.Windows.Controls.Page

#Region "QQQQQQQQQQQQQQQQQQQQQQQQQQQQQ自定义函数 SQL查询 QQQQQQQQQQQQQQQQQQQQQQQQQQQQQ"


    ''' <summary>
    ''' Captions the extension button with the first row's NAME, so Query should hold at least one
    ''' row. Only rows whose TYPE is 1 become menu items, each followed by a separator.
    ''' </summary>
    Private Sub ReportExtend(ByVal SC As SCDataView, ByVal RID1 As String, ByVal Query As IEnumerable(Of DataRow))

        SC.B_EXTEND.Header = Query(0)("NAME")
        SC.B_EXTEND.Visibility = Visibility.Visible

        Dim CMenuL As New C1MenuList
        CMenuL.Background = Application.Current.Resources("Background1")

        Dim i As Integer
        For i = 1 To Query.Count

            If Query(i - 1)("TYPE") = 1 Then

                Dim CMenuI As New C1MenuItem
                Dim CMenuI_C1S As New C1Separator
                Dim img As New Image
                img.Width = 16
                img.Height = 16
                img.Stretch = Windows.Media.Stretch.None
                img.Source = New BitmapImage(New Uri("/WelviTo;component/Image/Extend.png", UriKind.Relative))
                ' Thickness is a structure, so the margin is copied, changed and assigned back;
                ' setting fields on img.Margin directly would not reach the image.
                Dim vM As Thickness = img.Margin
                vM.Left = 7
                vM.Top = 1
                vM.Bottom = 0
                vM.Right = 0
                img.Margin = vM
                CMenuI.Icon = img
                CMenuI.HighlightedBackground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 130, 127, 127))
                CMenuI.HeaderForeground = Application.Current.Resources("Foreground1")
                CMenuI.Header = Query(i - 1)("NAME")
                CMenuI.Height = 26
                ' The whole row is kept in Tag so the click handler can read VERIFYSQL, EXECSQL
                ' and the message columns later.
                CMenuI.Tag = Query(i - 1)
                AddHandler CMenuI.Click, Sub(s As Object, e As SourcedEventArgs)
                                             Dim SCE As Object = CMenuI
                                             Dim RID As String = RID1
                                             ' The record ID is read from the menu list's
                                             ' DataContext when the item is clicked, not when the
                                             ' menu is built, so it follows whatever record is
                                             ' current at that moment.
                                             Dim BID As String = CType(SC.B_EXTEND.Content, C1.WPF.C1MenuList).DataContext
                                             ' VERIFYSQL takes precedence: a non-empty verify
                                             ' query goes through ExtendVerify, which may then run
                                             ' EXECSQL. With both columns empty, the click does
                                             ' nothing.
                                             If SCE.Tag("VERIFYSQL") <> "" Then
                                                 ExtendVerify(RID, BID, SCE.Tag)
                                             ElseIf SCE.Tag("EXECSQL") <> "" Then
                                                 ExtendExec(RID, BID, SCE.Tag)
                                             End If

                                         End Sub


                CMenuL.Items.Add(CMenuI)

                CMenuL.Items.Add(CMenuI_C1S)

            End If

        Next

        SC.B_EXTEND.Content = CMenuL


    End Sub

    '扩展校验
    Private Sub ExtendVerify(ByVal RID1 As String, ByVal BID1 As String, ByVal Query As DataRow)

        ' Wraps the verify query as IF EXISTS (...) SELECT 'True' ELSE SELECT 'False', so the
        ' scalar result is the text True or False. The template-ID and record-ID tokens become
        ' quoted literals with single quotes doubled; for example, an ID of ab'c becomes 'ab''c'.
        SQL = "IF EXISTS (" & GetVar(Query("VERIFYSQL"), "", "", "").Replace("#当前模板ID", "'" & Replace(RID1, "'", "''") & "'").Replace("#当前记录ID", "'" & Replace(BID1, "'", "''") & "'") & ") SELECT 'True' ELSE SELECT 'False'"

        ' When SQLVerify returns True, a warning appears and no SQL runs.
        If SQLVerify(5, SQL) Then
            C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' CmdB is shared, so it is cleared before it is set up again. ExtendExec reuses SQL and
        ' CmdB only after this method has read its result.
        ClearCmdB()
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Scalar
        CmdB.CommandText = SQL
        Dim ExecResult As DbCommandExecuteResult = CmdB.Execute()

        If ExecResult.ErrMsg = "" Then
            ' Only the exact text True goes on to the exec step, and only when EXECSQL is
            ' non-empty. Any other result shows VERIFYMSG2, if that column has text.
            If ExecResult.ScalarResult.ToString = "True" Then
                If Query("EXECSQL") <> "" Then
                    ExtendExec(RID1, BID1, Query)
                End If
            Else
                If Query("VERIFYMSG2") <> "" Then
                    C1MessageBox.Show(Query("VERIFYMSG2"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                End If
            End If
        Else
            ' Error code E3061 marks a failure in the verify step; ExtendExec uses E3062.
            C1MessageBox.Show(ExecResult.ErrMsg, MsgT3 & "E3061", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If

    End Sub

    '扩展SQL执行
    Private Sub ExtendExec(ByVal RID1 As String, ByVal BID1 As String, ByVal Query As DataRow)

        ' Applies the same token substitution as ExtendVerify but without the IF EXISTS wrapper,
        ' and runs the query as a non-query.
        SQL = GetVar(Query("EXECSQL"), "", "", "").Replace("#当前模板ID", "'" & Replace(RID1, "'", "''") & "'").Replace("#当前记录ID", "'" & Replace(BID1, "'", "''") & "'")

        If SQLVerify(5, SQL) Then
            C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If

        ClearCmdB()
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.CommandText = SQL
        Dim ExecResult As DbCommandExecuteResult = CmdB.Execute()

        If ExecResult.ErrMsg = "" Then

            ' COMPLETEMSG is shown only after a successful run, and only if it is non-empty.
            If Query("COMPLETEMSG") <> "" Then
                C1MessageBox.Show(Query("COMPLETEMSG"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            End If

        Else
            C1MessageBox.Show(ExecResult.ErrMsg, MsgT3 & "E3062", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If

    End Sub


#End Region


#Region "MMMMMMMMMMMMMMMMMMMMMMMMMMMMM模板菜单 树目录 加载 MMMMMMMMMMMMMMMMMMMMMMMMMMMMM"

    '递归构建树目录 分组
    Private Sub BuildingGroup(ByVal GID As String, ByVal Tr As C1TreeViewItem)

        ' Scans every SYS_GROUP row for children of GID. Recursion ends only if the PID links form
        ' no cycle.
        For i = 1 To Ds.Tables("SYS_GROUP").Rows().Count

            If Ds.Tables("SYS_GROUP").Rows(i - 1)("PID") = GID Then

                Dim SP As New StackPanel
                Dim Img As New Image
                Dim TB As New TextBlock
                Dim TBC As System.Windows.Media.SolidColorBrush = Application.Current.Resources("Foreground2")
                Dim Tvi As New C1TreeViewItem

                Img.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))

                ' A stored ICO blob replaces the default group icon only when it has more than one
                ' byte.
                If Ds.Tables("SYS_GROUP").Rows(i - 1)("ICO") IsNot Nothing AndAlso Not IsDBNull(Ds.Tables("SYS_GROUP").Rows(i - 1)("ICO")) Then
                    Dim BI As New BitmapImage
                    Dim MSDate() As Byte
                    MSDate = Ds.Tables("SYS_GROUP").Rows(i - 1)("ICO")
                    If MSDate.Length > 1 Then
                        BI.BeginInit()
                        BI.StreamSource = New IO.MemoryStream(MSDate)
                        BI.EndInit()
                        Img.Source = BI
                    End If
                    MSDate = Nothing
                    BI = Nothing
                End If

                TB.Text = Ds.Tables("SYS_GROUP").Rows(i - 1)("GROUPNAME")
                TB.Foreground = TBC
                Dim vM As Thickness = TB.Margin
                vM.Left = 2
                vM.Top = 3
                TB.Margin = vM
                TB.VerticalAlignment = Windows.VerticalAlignment.Center

                SP.Children.Add(Img)
                SP.Children.Add(TB)
                SP.Orientation = Orientation.Horizontal

                Tvi.HorizontalAlignment = HorizontalAlignment.Left
                Tvi.Header = SP
                Tvi.IsExpanded = True

                ' The G suffix marks group nodes. BuildingGroupView, GetTreeType and GetTreeID all
                ' rely on the last character of Tag.
                Tvi.Tag = Ds.Tables("SYS_GROUP").Rows(i - 1)("GID") + "G"
                ' A node starts collapsed when the row's ISEXPANDED is True, and expanded
                ' otherwise.
                If Ds.Tables("SYS_GROUP").Rows(i - 1)("ISEXPANDED") = True Then
                    Tvi.IsExpanded = False
                End If
                Tvi.IsTabStop = True

                Tr.Items.Add(Tvi)

                TBC = Nothing
                TB = Nothing
                Img = Nothing
                SP = Nothing

                ' Subgroups are added before BuildingTemp adds this group's templates, so in each
                ' group the child groups come first.
                BuildingGroup(Ds.Tables("SYS_GROUP").Rows(i - 1)("GID"), Tvi)   '递归加载子目录

                BuildingTemp(Tvi)   '查询组下面的模板

                Tvi = Nothing
                GC.Collect()

            End If
        Next

    End Sub

    '递归构建树目录 普通模板 & 超级表头 过滤 父目录下面没有模板的只保留子目录的
    Private Sub BuildingGroupView(ByVal Tr As C1TreeViewItem)

        ' Walks the children from last to first so a removal does not shift items not yet visited.
        ' With three items, i = 1, 2, 3 visits indexes 2, 1, 0. Only group nodes are removed:
        ' those with no children, and those left empty after their own subgroups are pruned.
        Dim Items_Count As Integer = Tr.Items.Count
        Dim Tvi As C1TreeViewItem

        For i = 1 To Items_Count
            Tvi = Tr.Items(Items_Count - i)

            If Strings.Right(Tvi.Tag, 1) = "G" Then '如果是目录

                If Tvi.Items.Count = 0 Then
                    Tr.Items.Remove(Tvi)
                Else
                    BuildingGroupView(Tvi)

                    If Tvi.Items.Count = 0 Then
                        Tr.Items.Remove(Tvi)
                    End If

                End If

            End If
        Next

    End Sub

    '递归构建树目录 查询组下面的模板
    Private Sub BuildingTemp(ByVal Tvi As C1TreeViewItem)

        ' Removes the G suffix to get the group ID; for example, 15G gives 15.
        Dim PID As String = Left(Tvi.Tag, Tvi.Tag.length - 1)
        Dim Query As IEnumerable(Of DataRow)
        Dim RID As String
        Dim TEMPLATENAME As String
        Dim TEMPLATETYPE As Integer
        Dim Ttv As C1TreeViewItem

        If UserDesign Then
            ' Designers see every template in the group.
            Query = Ds.Tables("SYS_VIEW_TEMPLATE").Rows.Where(Function(x) x("GID") = PID)
        Else
            ' Users who are not designers see only templates that are enabled or marked for testing.
            Query = Ds.Tables("SYS_VIEW_TEMPLATE").Rows.Where(Function(x) x("GID") = PID And (x("ISENABLE") = True Or x("ISTEST") = 1))
        End If

        ' The count is read once, but each Query(i - 1) below evaluates the filtered sequence
        ' again.
        Dim TVCount As Integer = Query.Count

        For i = 1 To TVCount

            RID = Query(i - 1)("RID").ToString
            TEMPLATENAME = Query(i - 1)("TEMPLATENAME")
            TEMPLATETYPE = Query(i - 1)("TEMPLATETYPE")
            Ttv = New C1TreeViewItem

            Dim SP As New StackPanel
            Dim Img As New Image
            Dim TB As New TextBlock
            Dim TBC As System.Windows.Media.SolidColorBrush = Application.Current.Resources("Foreground2")

            ' TEMPLATETYPE 1, 2 and 3 get default icons; any other type starts with no image.
            If TEMPLATETYPE = 1 Then
                Img.Source = New BitmapImage(New Uri("/Image/ExcelICO.png", UriKind.Relative))
            ElseIf TEMPLATETYPE = 2 Then
                Img.Source = New BitmapImage(New Uri("/Image/OlapICO.png", UriKind.Relative))
            ElseIf TEMPLATETYPE = 3 Then
                Img.Source = New BitmapImage(New Uri("/Image/CHARTICO.png", UriKind.Relative))
            End If

            ' A stored icon of more than one byte overrides the default and fixes the width at 24.
            If Query(i - 1)("ICO") IsNot Nothing AndAlso Not IsDBNull(Query(i - 1)("ICO")) Then
                Dim BI As New BitmapImage
                Dim MSDate() As Byte
                MSDate = Query(i - 1)("ICO")
                If MSDate.Length > 1 Then
                    BI.BeginInit()
                    BI.StreamSource = New IO.MemoryStream(MSDate)
                    BI.EndInit()
                    Img.Source = BI
                    Img.Width = 24
                End If
                BI = Nothing
                MSDate = Nothing
            End If

            TB.Text = TEMPLATENAME
            ' TITLECOLOR is read as four comma-separated parts, alpha, red, green and blue; for
            ' example, 255,200,0,0 gives opaque red. An empty string leaves the default
            ' foreground, and only a missing value takes Foreground2.
            If Query(i - 1)("TITLECOLOR") IsNot Nothing Then
                If Query(i - 1)("TITLECOLOR") <> "" Then
                    Dim FontC() As String
                    FontC = Split(Query(i - 1)("TITLECOLOR"), ",")
                    TB.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(FontC(0), FontC(1), FontC(2), FontC(3)))
                End If
            Else
                TB.Foreground = TBC
            End If

            Dim vM As Thickness = TB.Margin
            vM.Left = 2
            vM.Top = 3
            TB.Margin = vM
            ' Field positions are 0 WINDOWW, 1 WINDOWH, 2 ISMAXWINDOW, 3 ADDNAME, 4 ISPOP, 5
            ' TEMPLATETYPE and 6 ISENABLE. PartingTree reads fields by these indexes, so the order
            ' must stay fixed, and a comma inside a value shifts the later fields.
            TB.Tag = CStr(Query(i - 1)("WINDOWW")) & "," & CStr(Query(i - 1)("WINDOWH")) & "," & CStr(Query(i - 1)("ISMAXWINDOW")) & "," & CStr(Query(i - 1)("ADDNAME")) & "," & CStr(Query(i - 1)("ISPOP")) & "," & CStr(Query(i - 1)("TEMPLATETYPE")) & "," & CStr(Query(i - 1)("ISENABLE"))
            TB.VerticalAlignment = Windows.VerticalAlignment.Center

            If Query(i - 1)("TIPS") <> "" Then  '如果模板TIPS不为空
                ToolTipService.SetToolTip(TB, Query(i - 1)("TIPS"))
            End If

            SP.Children.Add(Img)
            SP.Children.Add(TB)
            SP.Orientation = Orientation.Horizontal

            Ttv.Header = SP
            ' The suffix records the kind of template: S for type 1 rows with ISSUPER set, T for
            ' other type 1 rows, O for type 2 and C for type 3. Other types get no Tag.
            If TEMPLATETYPE = 1 Then
                If Query(i - 1)("ISSUPER") Then
                    Ttv.Tag = RID & "S"
                Else
                    Ttv.Tag = RID & "T"
                End If
            ElseIf TEMPLATETYPE = 2 Then
                Ttv.Tag = RID & "O"
            ElseIf TEMPLATETYPE = 3 Then
                Ttv.Tag = RID & "C"
            End If


            Tvi.Items.Add(Ttv)

            SP = Nothing
            TB = Nothing
            Img = Nothing
            TBC = Nothing

        Next
        GC.Collect()
    End Sub

    '选择时判断展开还是收缩
    Private Sub TreeGroup_SelectionChanging(sender As Object, e As SelectionChangingEventArgs)
        '选择时根据当前选择节点判断是否继续
        If Not ILC Then
            ' Blocks any change of selection while ILC is False, which SelectionChanged sets
            ' before it starts loading a view.
            e.Cancel = True
        End If
    End Sub

    '选择项发生变化时
    Private Sub TreeGroup_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)

        Dim ReportType As String = ""
        Dim ISOpen As Boolean = True
        Dim ID As String = ""
        Dim TYPE As String
        ' The tree is taken from the SCTreeView that must be the first child of GridGT.
        Dim TV As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        Try
            If UserDesign Then

            End If
            '如果没有选择项 返回
            If TV.SelectedItem Is Nothing Then Exit Sub
            '如果选择的是ALL 返回
            If TV.SelectedItem.Tag = "-1" Then Exit Sub
            ' Group nodes carry no template, so selecting one leaves the current view as it is.
            TYPE = GetTreeType(TV)
            If TYPE = "G" Then Exit Sub
            '获取表ID
            ID = GetTreeID(TV)
            '获取类型 1普通 2OLAP 3CHART
            ReportType = PartingTree(TV.SelectedItem, 5)
            '获取表是否打开
            ISOpen = PartingTree(TV.SelectedItem, 6)
            ' Selection stays locked from here on. The paths shown set ILC back to True when a
            ' template is not open, after the S view is added, and on an exception.
            ILC = False

            ' S nodes are checked before ReportType, so they always load a ReportView into the
            ' cleared GridQY. A disabled S template leaves GridQY empty.
            If TYPE = "S" Then
                GridQY.Children.Clear()
                If Not ISOpen Then
                    ILC = True
                    Exit Sub
                End If
                Dim C1ExcelT As New ReportView
                C1ExcelT.RID = ID
                C1ExcelT.TYPE = "1"
                C1ExcelT.ID = ""
                C1ExcelT.JM = "1"
                C1ExcelT.FDID = ""
                C1ExcelT.SCE = New SCExcel
                GridQY.Children.Add(C1ExcelT)
                ILC = True
            ElseIf ReportType = "1" Then    '==========报表界面========

                LoadDataView()
                LockMsg = ""
                ' ViewPur starts as the always-false condition 1=2 before BuildingPurview runs for
                ' this template.
                ViewPur = "1=2"

                ' Each step returns False to stop loading. A disabled template stops after the
                ' permission step, so no SQL view or details are loaded.
                If Not BuildingPurview(ID) Then Exit Sub

                If Not ISOpen Then ILC = True : Exit Sub
                If Not BuildingSQLView(ID, "", "") Then Exit Sub

                If Not GetDetails(ID) Then Exit Sub

            ElseIf ReportType = "2" Then

                ' For OLAP and chart templates, loading goes on whatever BuildingPurview returns;
                ' only ISOpen stops it.
                ViewPur = "1=2"
                LoadOlapView()
                BuildingPurview(ID)

                If Not ISOpen Then ILC = True : Exit Sub
                GetOLAPProperty(ID)
                GetOLAPSource(ID)


            ElseIf ReportType = "3" Then

                LoadChartView()
                BuildingPurview(ID)

                If Not ISOpen Then ILC = True : Exit Sub
                LoadChartData(ID)

            End If


        Catch ex As Exception
            ' Any exception during loading is shown, and ILC is reset so the user can select
            ' again.
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            ILC = True
        End Try
    End Sub

    '获取树结点类型
    Private Function GetTreeType(ByVal TV As C1TreeView) As String

        ' Returns an empty string when nothing is selected, G for the -1 root, and otherwise the
        ' last character of Tag.
        Dim Tvi As C1TreeViewItem = TV.SelectedItem
        Dim Type As String = ""

        If Tvi Is Nothing Then
            Type = ""
        ElseIf Tvi.Tag = "-1" Then
            Type = "G"
        Else
            Type = Strings.Right(Tvi.Tag, 1)
        End If

        Return Type
    End Function

    '获取树结点ID
    Private Function GetTreeID(ByVal TV As C1TreeView) As String

        ' Drops the last character of Tag; for example, 42T gives 42.
        Dim Tvi As C1TreeViewItem = TV.SelectedItem
        Dim ID As String = ""

        If Tvi Is Nothing Then
            ID = ""
        Else
            ID = Left(Tvi.Tag, Tvi.Tag.length - 1)
        End If

        Return ID
    End Function

    '分解TagMsg
    Private Function PartingTree(ByVal TVI As C1TreeViewItem, ByVal WS As Integer) As String

        ' Reads the TextBlock that BuildingTemp placed second in the header StackPanel. Group
        ' nodes give no Tag there, so the result is an empty string.
        Dim SP As New StackPanel
        Dim TB As New TextBlock
        TB = CType(CType(TVI.Header, StackPanel).Children(1), TextBlock)

        If TB.Tag Is Nothing Then
            PartingTree = ""
            Exit Function
        End If

        Dim TagMsg() As String
        TagMsg = Split(TB.Tag.ToString, ",")

        ' Returns an empty string when the tag has too few fields. For
        ' 800,600,False,x,False,2,True, a WS of 5 gives 2 and a WS of 6 gives True.
        If TagMsg.Length > WS Then Return TagMsg(WS) Else Return ""
    End Function

#End Region


End Class
