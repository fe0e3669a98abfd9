' Fills a settings page of tiles from a SQLite-backed command object and builds two matching
' department trees. When the page loads, it maximizes the first tile and calls LoadSystem and
' LoadDept directly. The tile-change handler then runs the loader for whichever tile is maximized.
' Query results are kept in the shared Ds dataset under fixed table names, and each reload
' replaces the old table. RecursionDept reads the DeptTable that LoadDept has just stored, so it
' must only run after that table has been added.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports C1.WPF.DataGrid
Imports Microsoft.Win32
Imports C1.WPF
Imports System.Data.Wpf.Sqlite

Partial Public Class BasicSys
    Inherits System.Windows.Controls.Page

#Region "参数"

    ''' <summary>
    ''' Holds tables that outlive one query. LoadSystem stores "SYS_ADVPER" here and LoadDept stores
    ''' "DeptTable", which RecursionDept walks. Each loader removes its old table by name before
    ''' adding the new one, so only the latest copy is kept.
    ''' </summary>
    Dim Ds As New System.Data.Wpf.Sqlite.DataSet

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Calls the first two loaders directly, so the system settings and department trees are filled
    ''' whether or not the index change below raises an event.
    ''' </summary>
    Private Sub BasicSys_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        CTV.MaximizedIndex = 0
        LoadSystem()
        LoadDept()
    End Sub

    ''' <summary>
    ''' Maps the maximized tile index to its loader, so switching tiles reloads that tile's data
    ''' from the database each time. An index outside 0 to 9 loads nothing.
    ''' </summary>
    Private Sub C1TileView_MaximizedIndexChanged(sender As Object, e As PropertyChangedEventArgs(Of Integer))
        If e.NewValue = 0 Then
            LoadSystem()
        ElseIf e.NewValue = 1 Then
            LoadDept()
        ElseIf e.NewValue = 2 Then
            LoadUser()
        ElseIf e.NewValue = 3 Then
            LoadTreeGroup()
        ElseIf e.NewValue = 4 Then
            LoadAutoID()
        ElseIf e.NewValue = 5 Then
            LoadDataType()
        ElseIf e.NewValue = 6 Then
            LoadDataLog(1)
        ElseIf e.NewValue = 7 Then
            LoadUsers()
        ElseIf e.NewValue = 8 Then
            LoadOnline()
        ElseIf e.NewValue = 9 Then
            LoadBackup()
        End If
    End Sub

    Private Sub Image_MouseClick(sender As Object, e As MouseButtonEventArgs)
        ' Tag is read late bound and must convert to an Integer tile index. For example, a Tag of
        ' 3 maximizes the fourth tile, which the index-changed handler maps to LoadTreeGroup.
        CTV.MaximizedIndex = sender.Tag
    End Sub

    Private Sub LoadSystem()
        Try

            ' Returns without querying while the T_Company control is still Nothing.
            If T_Company Is Nothing Then Exit Sub

            ' CmdB is shared by every loader, so it is reset before a new statement, type and
            ' execute mode are set.
            ClearCmdB()
            ' Three statements are sent in one batch, and their results come back in order as
            ' ReaderDataSet(0) for settings, (1) for the root department and (2) for the operator
            ' permissions.
            SQL = "SELECT * FROM SYS_BASIS ORDER BY ID;"
            SQL &= "SELECT DEPTNAME FROM SYS_DEPT WHERE PID='-1';"
            ' Single quotes in UUID are doubled, so a value such as O'Neil stays inside the quoted
            ' literal.
            SQL &= "SELECT * FROM SYS_ADVPER WHERE UUID='" & Replace(UUID, "'", "''") & "'"

            CmdB.CommandText = SQL
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader

            Dim RS As DbCommandExecuteResult
            RS = CmdB.Execute()

            ' An empty ErrMsg marks a successful execute. Any other text is shown with code E1001
            ' and nothing on the page is changed.
            If RS.ErrMsg = "" Then
                Dim DDsID As Integer = Ds.Tables.IndexOf("SYS_ADVPER")
                If DDsID <> -1 Then
                    Ds.Tables.RemoveAt(DDsID)
                End If
                RS.ReaderDataSet(2).TableName = "SYS_ADVPER"      '操作员权限表
                Ds.Tables.Add(RS.ReaderDataSet(2))

                ' Expects at least one department whose PID is '-1'. An empty result makes Rows(0)
                ' throw, which lands in the Catch with code E1003.
                T_Company.Text = RS.ReaderDataSet(1).Rows(0)("DEPTNAME")

                ' Each SYS_BASIS row is one setting keyed by ID. Rows with an ID that has no
                ' branch here, or with ID 9 or 10, are read and ignored.
                For i = 1 To RS.ReaderDataSet(0).Rows.Count
                    If RS.ReaderDataSet(0).Rows(i - 1)("ID") = 1 Then
                        T_Title.Text = RS.ReaderDataSet(0).Rows(i - 1)("TITLE")
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 2 Then
                        ' An image row only changes the control when IMAGEDATA holds data. The raw
                        ' value goes into Tag and the text announces that an image is stored, so a
                        ' NULL leaves the earlier text and Tag as they were.
                        If RS.ReaderDataSet(0).Rows(i - 1)("IMAGEDATA") IsNot Nothing Then
                            If Not IsDBNull(RS.ReaderDataSet(0).Rows(i - 1)("IMAGEDATA")) Then
                                T_TitleImg.Tag = RS.ReaderDataSet(0).Rows(i - 1)("IMAGEDATA")
                                T_TitleImg.Text = "已有图片[标准尺寸：宽自动 高38]"
                            End If
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 3 Then
                        If RS.ReaderDataSet(0).Rows(i - 1)("IMAGEDATA") IsNot Nothing Then
                            If Not IsDBNull(RS.ReaderDataSet(0).Rows(i - 1)("IMAGEDATA")) Then
                                T_TopImg.Tag = RS.ReaderDataSet(0).Rows(i - 1)("IMAGEDATA")
                                T_TopImg.Text = "已有图片[标准尺寸：宽433 高96]"
                            End If
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 7 Then
                        ' This only ever checks the box, so a TITLE other than "1" keeps whatever
                        ' state IsReport already had. Because rows are ordered by ID, a later ID
                        ' 16 row set to "1" unchecks and disables IsReport after this.
                        If RS.ReaderDataSet(0).Rows(i - 1)("TITLE") = "1" Then
                            IsReport.IsChecked = True
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 9 Then
                        'nothing
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 10 Then
                        'nothing
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 11 Then
                        ' A NULL TITLE reads as Nothing and leaves the text box as it is.
                        If RS.ReaderDataSet(0).Rows(i - 1)("TITLE") IsNot Nothing Then
                            T_Remark.Text = RS.ReaderDataSet(0).Rows(i - 1)("TITLE")
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 12 Then
                        If RS.ReaderDataSet(0).Rows(i - 1)("TITLE") = "1" Then
                            IsTask.IsChecked = True
                        Else
                            IsTask.IsChecked = False
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 15 Then
                        If RS.ReaderDataSet(0).Rows(i - 1)("TITLE") = "1" Then
                            IsAgentTask.IsChecked = True
                        Else
                            IsAgentTask.IsChecked = False
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 16 Then
                        If RS.ReaderDataSet(0).Rows(i - 1)("TITLE") = "1" Then
                            IsModule.IsChecked = True
                            IsReport.IsEnabled = False
                            IsReport.IsChecked = False
                            IsGModule.IsEnabled = True
                        Else
                            IsModule.IsChecked = False
                            IsGModule.IsEnabled = False
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 17 Then
                        ' TITLE is converted implicitly to the numeric Value, so a non-numeric
                        ' TITLE throws and is reported as E1003.
                        T_PassLen.Value = RS.ReaderDataSet(0).Rows(i - 1)("TITLE")
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 18 Then
                        ' TITLE packs two flags, with the first character for the user lock and
                        ' the last for the admin lock. For "11" both are checked, for "10" the
                        ' user lock is checked and the admin lock unchecked, and for "01" the user
                        ' lock is unchecked and the admin box is disabled.
                        If Left(RS.ReaderDataSet(0).Rows(i - 1)("TITLE"), 1) = "1" Then
                            IsUserLock.IsChecked = True

                            If Right(RS.ReaderDataSet(0).Rows(i - 1)("TITLE"), 1) = "1" Then
                                IsAdminLock.IsChecked = True
                            Else
                                IsAdminLock.IsChecked = False
                            End If
                        Else
                            IsUserLock.IsChecked = False
                            IsAdminLock.IsEnabled = False
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 19 Then
                        If RS.ReaderDataSet(0).Rows(i - 1)("TITLE") = "1" Then
                            IsJKD.IsChecked = True
                        Else
                            IsJKD.IsChecked = False
                        End If
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 20 Then
                        T_HelpUrl.Text = RS.ReaderDataSet(0).Rows(i - 1)("TITLE")
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 21 Then
                        T_HelpName.Text = RS.ReaderDataSet(0).Rows(i - 1)("TITLE")
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 22 Then
                        T_VerName.Text = RS.ReaderDataSet(0).Rows(i - 1)("TITLE")
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 23 Then
                        T_ReportName.Text = RS.ReaderDataSet(0).Rows(i - 1)("TITLE")
                    ElseIf RS.ReaderDataSet(0).Rows(i - 1)("ID") = 24 Then
                        T_Support.Text = RS.ReaderDataSet(0).Rows(i - 1)("TITLE")
                    End If
                Next
            Else
                C1MessageBox.Show(RS.ErrMsg, MsgT3 & "E1001",
                          C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If

            ' Drops the result sets, whose needed rows are now either in Ds or copied into
            ' controls, and then forces a garbage collection.
            RS.ReaderDataSet = Nothing
            GC.Collect()
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1003",
                              C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

#Region "根据数据库中的表格结构，解析成内存Table并绑定显示缓冲"

    '装入用户部门
    Private Sub LoadDept()
        ' These hold the root items of the two trees and are handed to RecursionDept as the
        ' parents of the first level.
        Dim TTii As New C1TreeViewItem
        Dim TTii2 As New C1TreeViewItem

        If TreeDept Is Nothing Then Exit Sub

        Try

            ' Both trees are emptied first, so a reload never appends a second copy of the
            ' hierarchy.
            TreeDept.Items.Clear()
            TreeUser.Items.Clear()

            DataDept.ItemsSource = Nothing

            ClearCmdB()

            ' Rows come back in DEPTNUMBER order, and RecursionDept adds children in row order, so
            ' siblings appear in that order.
            CmdB.CommandText = "SELECT DID,PID,DEPTNAME FROM SYS_DEPT ORDER BY DEPTNUMBER"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader

            Dim RS As DbCommandExecuteResult
            RS = CmdB.Execute()

            If RS.ErrMsg = "" Then
                Dim DDsID As Integer = Ds.Tables.IndexOf("DeptTable")
                If DDsID <> -1 Then
                    Ds.Tables.Remove("DeptTable")
                End If
                RS.ReaderResult.TableName = "DeptTable"
                Ds.Tables.Add(RS.ReaderResult)

                If Ds.Tables("DeptTable").Rows.Count > 0 Then
                    For i = 1 To Ds.Tables("DeptTable").Rows.Count
                        ' Only the row with this fixed DID becomes the root, and Exit For stops at
                        ' the first match. If no row has that DID, both trees stay empty, and
                        ' departments outside its branch never appear.
                        If Ds.Tables("DeptTable").Rows(i - 1)("DID") = "91c8f637-37a4-4117-992a-d5c425418cd8" Then
                            Dim SP1 As New StackPanel     '准备一个容器
                            Dim IMG1 As New System.Windows.Controls.Image    '准备一个图表
                            Dim txtblock As New TextBlock
                            ' The "Foreground2" application resource must be a SolidColorBrush, or
                            ' this assignment throws and the load ends with E1005.
                            Dim resource As SolidColorBrush = Application.Current.Resources("Foreground2")
                            TTii = New C1TreeViewItem
                            IMG1.Source = New BitmapImage(New Uri("/WelviTo;component/Image/Dept16.png", UriKind.Relative))
                            IMG1.Stretch = Media.Stretch.None
                            txtblock.Text = Ds.Tables("DeptTable").Rows(i - 1)("DEPTNAME")
                            txtblock.Foreground = resource
                            txtblock.Margin = New Thickness(1, 3, 0, 0)
                            SP1.Children.Add(IMG1)
                            SP1.Children.Add(txtblock)
                            SP1.Orientation = Orientation.Horizontal    '水平排列
                            TTii.HorizontalAlignment = HorizontalAlignment.Left
                            TTii.Header = SP1
                            TTii.Tag = Ds.Tables("DeptTable").Rows(i - 1)("DID")
                            ' The root is selected and expanded in both trees, so the first level
                            ' is visible at once.
                            TTii.IsSelected = True
                            TTii.IsExpanded = True
                            TreeDept.Items.Add(TTii)

                            ' A second, identical item is built because a WPF element can have
                            ' only one parent, so the same item cannot be placed in both TreeDept
                            ' and TreeUser.
                            Dim SP2 As New StackPanel     '准备一个容器
                            Dim IMG2 As New System.Windows.Controls.Image    '准备一个图表
                            Dim txtblock2 As New TextBlock
                            Dim resource2 As SolidColorBrush = Application.Current.Resources("Foreground2")
                            TTii2 = New C1TreeViewItem
                            IMG2.Source = New BitmapImage(New Uri("/WelviTo;component/Image/Dept16.png", UriKind.Relative))
                            IMG2.Stretch = Media.Stretch.None
                            txtblock2.Text = Ds.Tables("DeptTable").Rows(i - 1)("DEPTNAME")
                            txtblock2.Foreground = resource2
                            txtblock2.Margin = New Thickness(1, 3, 0, 0)
                            SP2.Children.Add(IMG2)
                            SP2.Children.Add(txtblock2)
                            SP2.Orientation = Orientation.Horizontal    '水平排列
                            TTii2.HorizontalAlignment = HorizontalAlignment.Left
                            TTii2.Header = SP2
                            TTii2.Tag = Ds.Tables("DeptTable").Rows(i - 1)("DID")
                            TTii2.IsSelected = True
                            TTii2.IsExpanded = True
                            TreeUser.Items.Add(TTii2)
                            ' Starts the depth-first build under the two root items.
                            RecursionDept("91c8f637-37a4-4117-992a-d5c425418cd8", TTii, TTii2)
                            Exit For
                        End If
                    Next
                End If

            Else
                ' A failed query shows E1004 and leaves both trees empty after the clear above.
                C1MessageBox.Show(RS.ErrMsg, MsgT3 & "E1004",
                             C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If

            RS.ReaderResult = Nothing
            RS = Nothing

            GC.Collect()
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1005",
                              C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try

    End Sub

    '递归显示树形
    Private Sub RecursionDept(DID As String, ByVal Tt As C1TreeViewItem, ByVal Tt2 As C1TreeViewItem)
        ' Each matching child gets one item for each tree, and both are then passed down so
        ' grandchildren attach under the matching node in each tree.
        Dim T1t As C1TreeViewItem      '第一层目录
        Dim T1t2 As C1TreeViewItem      '第一层目录

        ' Every call scans the whole DeptTable. PID links must form a tree, because a chain that
        ' leads back to a department already on the path would recurse until the stack overflows.
        For x = 1 To Ds.Tables("DeptTable").Rows.Count
            ' PID is compared late bound with the parent's DID, so only direct children of the
            ' current node match.
            If Ds.Tables("DeptTable").Rows(x - 1)("PID") = DID Then
                Dim SPi As New StackPanel     '准备一个容器
                Dim IMGi As New System.Windows.Controls.Image    '准备一个图表
                Dim txtblockj As New TextBlock
                Dim resource As SolidColorBrush = Application.Current.Resources("Foreground2")
                T1t = New C1TreeViewItem
                IMGi.Source = New BitmapImage(New Uri("/WelviTo;component/Image/Dept16.png", UriKind.Relative))
                ' ToString turns a NULL DEPTNAME into an empty label instead of failing the
                ' conversion.
                txtblockj.Text = Ds.Tables("DeptTable").Rows(x - 1)("DEPTNAME").ToString
                txtblockj.Foreground = resource
                txtblockj.Margin = New Thickness(1, 3, 0, 0)
                SPi.Children.Add(IMGi)
                SPi.Children.Add(txtblockj)
                SPi.Orientation = Orientation.Horizontal    '水平排列
                T1t.Header = SPi
                T1t.Tag = Ds.Tables("DeptTable").Rows(x - 1)("DID").ToString
                T1t.IsExpanded = True
                Tt.Items.Add(T1t)

                Dim SPi2 As New StackPanel     '准备一个容器
                Dim IMGi2 As New System.Windows.Controls.Image    '准备一个图表
                Dim txtblockj2 As New TextBlock
                Dim resource2 As SolidColorBrush = Application.Current.Resources("Foreground2")
                T1t2 = New C1TreeViewItem
                IMGi2.Source = New BitmapImage(New Uri("/WelviTo;component/Image/Dept16.png", UriKind.Relative))
                txtblockj2.Text = Ds.Tables("DeptTable").Rows(x - 1)("DEPTNAME").ToString
                txtblockj2.Foreground = resource
                txtblockj2.Margin = New Thickness(1, 3, 0, 0)
                SPi2.Children.Add(IMGi2)
                SPi2.Children.Add(txtblockj2)
                SPi2.Orientation = Orientation.Horizontal    '水平排列
                T1t2.Header = SPi2
                T1t2.Tag = Ds.Tables("DeptTable").Rows(x - 1)("DID").ToString
                T1t2.IsExpanded = True
                Tt2.Items.Add(T1t2)

                ' Recursing with this child's DID and its two new items builds the subtree below
                ' it before the scan moves on to the next sibling.
                RecursionDept(Ds.Tables("DeptTable").Rows(x - 1)("DID").ToString, T1t, T1t2)
            End If
        Next

    End Sub

#End Region

End Class
