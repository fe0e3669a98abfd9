' Loads the page's user list and group tree from the database and binds them to controls. LoadUser
' runs one batched query of three statements: the first result feeds the user grid, the second
' fills a list of group check boxes, and the third is kept in Ds as SYS_USERS_LINK. The grid's
' columns are generated from the first result's schema. LoadTreeGroup reads SYS_GROUP into Ds as
' GroupTable, builds a fixed root node tagged "-1", calls RecursionGroup to hang every descendant
' under it, and fills the parent-group combo box from the same table. Both methods call ClearCmdB
' before setting CmdB's command, and each failure shows a message box with its own error code.
Imports System.IO
Imports System.Windows
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports Newtonsoft.Json
Partial Public Class BasicSys
    Inherits System.Windows.Controls.Page

#Region "员工管理"

    '加载员工数据
    Private Sub LoadUser()
        ' Returns without querying when the grid control is not yet available.
        If DataUser Is Nothing Then Exit Sub
        Try
            Dim HideUUID As String = ""
            ' A row whose UUID equals this fixed value is left out of the grid unless the current
            ' UUID is that same value.
            If UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then HideUUID = "0e6c2110-37a6-40e0-8fd9-a82edad11bae"

            ClearCmdB()
            ' Three statements are batched so one Execute returns three tables in ReaderDataSet:
            ' index 0 holds the users, 1 the user groups and 2 the link table. The code below
            ' depends on this order.
            SQL = "SELECT UUID,DID,ADDUID,USERPASS,USERNAME,LOGINNAME,USERMOBILE,USEREMAIL,DEPTNAME,ISMANAGE,ISDESIGN,ISBULLETIN,ISENABLE,USERLOCK,ISRL,ISAPP,ISSYNC,CUSTOMTEXT1,CUSTOMTEXT2,CUSTOMTEXT3,CUSTOMTEXT4,CUSTOMTEXT5,CUSTOMINT1,CUSTOMINT2,CUSTOMDATE1,CUSTOMDATE2 FROM SYS_VIEW_USER WHERE UUID<>'" & HideUUID & "' ORDER BY SEQ;"
            SQL &= "SELECT UGID,USERSNAME,USERSREMARK FROM SYS_USERS ORDER BY SEQ;"
            SQL &= "SELECT * FROM SYS_USERS_LINK"
            CmdB.CommandText = SQL
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            ' IsLoading is switched back off on every path: success, error message and exception.
            DataUser.IsLoading = True
            Dim ResulT As DbCommandExecuteResult = CmdB.Execute
            ' Clearing the source before checking the result leaves the grid empty if the query
            ' failed.
            DataUser.ItemsSource = Nothing

            If ResulT.ErrMsg = "" Then
                ' Columns are generated only when the grid has none. Later loads keep the existing
                ' columns and just rebind the rows.
                If DataUser.Columns.Count = 0 Then
                    ' For each result column both kinds of column are created; only the one
                    ' matching the column name is configured and possibly added.
                    For I = 1 To ResulT.ReaderDataSet(0).Columns.Count
                        Dim Col As New DataGridTextColumn
                        Dim CheckCol As New DataGridCheckBoxColumn
                        Select Case ResulT.ReaderDataSet(0).Columns(I - 1).ColumnName
                            Case "ISMANAGE", "ISDESIGN", "ISBULLETIN", "ISENABLE", "USERLOCK", "ISRL", "ISAPP", "ISSYNC"
                                CheckCol.Header = ResulT.ReaderDataSet(0).Columns(I - 1).ColumnName
                                CheckCol.CanUserSort = True
                                CheckCol.CellContentStyle = TryCast(Me.Resources("CheckBoxStyle"), Style)
                                ' A binding path of the form "[NAME]" uses the row's string
                                ' indexer, so each cell reads its column by name from the DataRow.
                                CheckCol.Binding = New System.Windows.Data.Binding("[" & CheckCol.Header.ToString & "]")
                                If CheckCol.Header = "ISMANAGE" Then
                                    CheckCol.Header = "设置权限"
                                ElseIf CheckCol.Header = "ISDESIGN" Then
                                    CheckCol.Header = "设计权限"
                                ElseIf CheckCol.Header = "ISBULLETIN" Then
                                    CheckCol.Header = "公告权限"
                                ElseIf CheckCol.Header = "ISENABLE" Then
                                    CheckCol.Header = "启用"
                                ElseIf CheckCol.Header = "USERLOCK" Then
                                    CheckCol.Header = "锁定"
                                ElseIf CheckCol.Header = "ISRL" Then
                                    CheckCol.Header = "重复登录"
                                ElseIf CheckCol.Header = "ISAPP" Then
                                    CheckCol.Header = "允许APP登录"
                                ElseIf CheckCol.Header = "ISSYNC" Then
                                    CheckCol.Header = "同步"
                                End If
                                ' ISSYNC and ISAPP get a configured column that is never added, so
                                ' these two flags are loaded but not shown.
                                If ResulT.ReaderDataSet(0).Columns(I - 1).ColumnName <> "ISSYNC" AndAlso ResulT.ReaderDataSet(0).Columns(I - 1).ColumnName <> "ISAPP" Then
                                    DataUser.Columns.Add(CheckCol)
                                End If

                            Case Else
                                Col.Header = ResulT.ReaderDataSet(0).Columns(I - 1).ColumnName
                                Col.CanUserSort = True
                                Col.Binding = New System.Windows.Data.Binding("[" & Col.Header.ToString & "]")
                                ' Identifier, password and custom fields stay bound but are
                                ' collapsed. An empty FilterMemberPath keeps them out of
                                ' filtering, while visible columns filter on their own indexer
                                ' path.
                                If Col.Header = "UUID" Or Col.Header = "DID" Or Col.Header = "ADDUID" Or Col.Header = "USERPASS" Or Col.Header = "CUSTOMTEXT1" Or Col.Header = "CUSTOMTEXT2" Or Col.Header = "CUSTOMTEXT3" Or Col.Header = "CUSTOMTEXT4" Or Col.Header = "CUSTOMTEXT5" Or Col.Header = "CUSTOMINT1" Or Col.Header = "CUSTOMINT2" Or Col.Header = "CUSTOMDATE1" Or Col.Header = "CUSTOMDATE2" Then
                                    Col.Visibility = Visibility.Collapsed
                                    Col.FilterMemberPath = ""
                                Else
                                    Col.FilterMemberPath = "[" & Col.Header.ToString & "]"
                                End If
                                ' Headers are renamed only after the visibility check, because
                                ' that check compares the original database names.
                                If Col.Header = "USERNAME" Then
                                    Col.Header = "姓名"
                                ElseIf Col.Header = "LOGINNAME" Then
                                    Col.Header = "用户名"
                                ElseIf Col.Header = "USERMOBILE" Then
                                    Col.Header = "手机号码"
                                ElseIf Col.Header = "DEPTNAME" Then
                                    Col.Header = "所属部门"
                                ElseIf Col.Header = "USEREMAIL" Then
                                    Col.Header = "电子邮件"
                                End If
                                DataUser.Columns.Add(Col)
                        End Select
                    Next
                End If

                DataUser.IsLoading = False
                DataUser.CanUserFilter = True


                ' The first table's rows become the grid items, matching the indexer bindings set
                ' up above.
                DataUser.ItemsSource = ResulT.ReaderDataSet(0).Rows

                ' Any earlier copy is removed first, because adding a second table with the same
                ' name to a DataSet's Tables throws.
                If Ds.Tables.IndexOf("SYS_USERS_LINK") <> -1 Then Ds.Tables.Remove("SYS_USERS_LINK")
                ResulT.ReaderDataSet(2).TableName = "SYS_USERS_LINK"
                Ds.Tables.Add(ResulT.ReaderDataSet(2))

                ' The group list is rebuilt from scratch. Each check box carries the group's UGID
                ' in Tag and shows USERSNAME.
                ListUsers.Items.Clear()
                For I = 1 To ResulT.ReaderDataSet(1).Rows.Count
                    Dim CheckBox_ As New System.Windows.Controls.CheckBox
                    CheckBox_.Tag = ResulT.ReaderDataSet(1).Rows(I - 1)("UGID")
                    CheckBox_.Content = ResulT.ReaderDataSet(1).Rows(I - 1)("USERSNAME")
                    ListUsers.Items.Add(CheckBox_)
                Next

            Else
                DataUser.IsLoading = False
                C1.WPF.C1MessageBox.Show(ResulT.ErrMsg, MsgT3 + "E1006", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
            ' Only the result's reference is dropped here. The rows stay reachable through
            ' ItemsSource and the link table through Ds.
            ResulT.ReaderDataSet = Nothing
            GC.Collect()

        Catch ex As Exception
            DataUser.IsLoading = False
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 + "E1007", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "树形分组"

    '加载树形分组
    Private Sub LoadTreeGroup()
        Try
            If TreeGroup Is Nothing Then Exit Sub

            ClearCmdB()
            ' Both controls are emptied before the query runs, so after a failed query they stay
            ' empty.
            TreeGroup.Items.Clear()
            T_GroupParent.Items.Clear()

            CmdB.CommandText = "SELECT * FROM SYS_GROUP ORDER BY GROUPNUMBER"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim ResulT As DbCommandExecuteResult = CmdB.Execute
            If ResulT.ErrMsg = "" Then
                ' Replacing GroupTable keeps a single copy in Ds. RecursionGroup and the combo
                ' loop read from it, so it must be in place before the tree is built.
                If Ds.Tables.IndexOf("GroupTable") <> -1 Then Ds.Tables.Remove("GroupTable")
                ResulT.ReaderResult.TableName = "GroupTable"
                Ds.Tables.Add(ResulT.ReaderResult)
                ResulT.ReaderResult = Nothing

                Dim TT As New C1.WPF.C1TreeViewItem
                Dim SP As New System.Windows.Controls.StackPanel
                Dim IM As New System.Windows.Controls.Image
                Dim TB As New System.Windows.Controls.TextBlock

                Dim SolidColorBrush As System.Windows.Media.SolidColorBrush = Application.Current.Resources("Foreground2")
                ' This is the default root icon. It is replaced below by the stored ICO of the
                ' group row whose PID is "-2".
                IM.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))

                For I = 1 To Ds.Tables("GroupTable").Rows.Count
                    ' Only the first row with PID "-2" is considered, and the loop exits after it
                    ' whether or not it has an icon. A null ICO, or one of at most one byte, keeps
                    ' the default image.
                    If Ds.Tables("GroupTable").Rows(I - 1)("PID") = "-2" Then
                        Dim ImG As New System.Windows.Media.Imaging.BitmapImage
                        If Ds.Tables("GroupTable").Rows(I - 1)("ICO") Is Nothing OrElse IsDBNull(Ds.Tables("GroupTable").Rows(I - 1)("ICO")) Then Exit For
                        Dim ICOByte As Byte() = Ds.Tables("GroupTable").Rows(I - 1)("ICO")
                        If ICOByte.Length > 1 Then
                            ImG.BeginInit()
                            ImG.StreamSource = New MemoryStream(ICOByte)
                            ImG.EndInit()
                            IM.Source = ImG
                        End If
                        Exit For
                    End If
                Next
                TB.Text = "全部分类"
                TB.Foreground = SolidColorBrush
                TB.Margin = New Thickness(2, 3, 0, 0)
                SP.Children.Add(IM)
                SP.Children.Add(TB)
                SP.Orientation = System.Windows.Controls.Orientation.Horizontal
                TT.Header = SP
                ' RecursionGroup matches this tag against PID to find the top-level groups.
                TT.Tag = "-1"
                TT.IsExpanded = True
                TT.IsSelected = True
                TT.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                TreeGroup.Items.Add(TT)
                LoadGroup("-1")
                ' Example: rows A (PID "-1") and B (PID "A") produce root → A → B, with every node
                ' expanded.
                RecursionGroup("-1", TT)

                '组织目录绑定
                For I = 1 To Ds.Tables("GroupTable").Rows.Count
                    Dim CBI As New C1.WPF.C1ComboBoxItem
                    CBI.Content = Ds.Tables("GroupTable").Rows(I - 1)("GROUPNAME")
                    ' The PID "-2" row is offered under its own name but tagged "-1", so choosing
                    ' it selects the root. Every other entry is tagged with its GID.
                    If Ds.Tables("GroupTable").Rows(I - 1)("PID") = "-2" Then
                        CBI.Tag = "-1"
                    Else
                        CBI.Tag = Ds.Tables("GroupTable").Rows(I - 1)("GID")
                    End If
                    T_GroupParent.Items.Add(CBI)
                Next
            Else
                C1.WPF.C1MessageBox.Show(ResulT.ErrMsg, MsgT3 + "E1008", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
            ' This repeats the earlier reset so the reference is also dropped when the query
            ' returned an error.
            ResulT.ReaderResult = Nothing
            GC.Collect()
        Catch ex As Exception
            C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 + "E1009", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End Try
    End Sub

    '加载树形分组数据
    Private Sub RecursionGroup(ByVal GID As String, ByVal Tt As C1.WPF.C1TreeViewItem)
        ' Each call scans the whole table, so building the tree scans every row once for the root
        ' and once for each node added.
        For I = 1 To Ds.Tables("GroupTable").Rows.Count
            If Ds.Tables("GroupTable").Rows(I - 1)("PID") = GID Then
                Dim SP As New System.Windows.Controls.StackPanel
                Dim IM As New System.Windows.Controls.Image
                Dim TB As New System.Windows.Controls.TextBlock

                Dim SolidColorBrush As System.Windows.Media.SolidColorBrush = Application.Current.Resources("Foreground2")

                Dim ChildItem As New C1.WPF.C1TreeViewItem
                ' Each node starts with the default icon and switches to its own ICO bytes only if
                ' they are present, not DBNull and longer than one byte.
                IM.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
                If Ds.Tables("GroupTable").Rows(I - 1)("ICO") IsNot Nothing Then
                    If Not IsDBNull(Ds.Tables("GroupTable").Rows(I - 1)("ICO")) Then
                        Dim ImG As New System.Windows.Media.Imaging.BitmapImage
                        Dim ICOByte As Byte() = Ds.Tables("GroupTable").Rows(I - 1)("ICO")
                        If ICOByte.Length > 1 Then
                            ImG.BeginInit()
                            ImG.StreamSource = New MemoryStream(ICOByte)
                            ImG.EndInit()
                            IM.Source = ImG
                        End If
                    End If

                End If
                TB.Text = Ds.Tables("GroupTable").Rows(I - 1)("GROUPNAME").ToString
                TB.Foreground = SolidColorBrush
                TB.Margin = New Thickness(2, 3, 0, 0)
                SP.Children.Add(IM)
                SP.Children.Add(TB)
                SP.Orientation = System.Windows.Controls.Orientation.Horizontal
                SP.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                ChildItem.Header = SP
                ' The GID is stored as a string in Tag, and the recursive call below uses the same
                ' string to find this node's children.
                ChildItem.Tag = Ds.Tables("GroupTable").Rows(I - 1)("GID").ToString
                ChildItem.IsExpanded = True

                ChildItem.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                Tt.Items.Add(ChildItem)
                ' The tree is built depth-first: a node's whole subtree is added before the next
                ' sibling row is examined.
                RecursionGroup(Ds.Tables("GroupTable").Rows(I - 1)("GID").ToString, ChildItem)
            End If
        Next
    End Sub

#End Region

End Class
