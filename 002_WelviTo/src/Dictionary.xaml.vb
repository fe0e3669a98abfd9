' Builds a browser over report templates and their data dictionary. On load, one batched query
' fills a group table and a template table, and from these a tree of groups and templates is built
' recursively under an "all" root. Each tree tag carries a one-character suffix ("G" for a group,
' "T" for a template) that the click handlers strip to get the key. Clicking a node lists its
' tables into TT, and viewing the checked tables lists their fields into TF. Generate writes a
' SELECT from the checked rows into T_SQL, which Exec runs; Find searches the field dictionary,
' and Create View wraps T_SQL in a CREATE VIEW. Each database call first resets the shared CmdB
' with ClearCmdB.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports C1.WPF
Imports System.Data.Wpf.Sqlite

Public Class Dictionary
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' GroupTable and TempTable are filled once on load and read by the tree builders. TT holds the
    ''' tables listed for the last clicked node and TF the fields of the last viewed tables. Both
    ''' are reset on each tree click, and B_Generate refuses to run while TT is Nothing.
    ''' </summary>
    Dim TempTable, PurviewTable, GroupTable, TT, TF As System.data.wpf.sqlite.DataTable


    Private Sub Dictionary_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The handler detaches itself so that a later Loaded event on the same instance does not
        ' run it again; the item-count test below also stops the tree from being built twice.
        RemoveHandler Me.Loaded, AddressOf Dictionary_Loaded

        Try

            ' On a later load the tree is left as it is and only the pending SQL below is run.
            If TreeGroup.Items.Count = 0 Then '是否已经加载
                ClearCmdB()
                ' The two SELECTs are sent as one batch, and their order fixes the indexes read
                ' below: result set 0 is groups and result set 1 is templates. Editions 1 and 2
                ' list the report templates only.
                SQL = "SELECT * FROM SYS_GROUP ORDER BY GROUPNUMBER;"
                If VerID = 1 OrElse VerID = 2 Then
                    SQL = SQL + "SELECT RID,GID,TEMPLATENAME,ICO,TEMPLATETYPE,TITLECOLOR FROM SYS_VIEW_TEMPLATE WHERE TEMPLATETYPE=1 ORDER BY TEMPLATENUMBER ASC"
                ElseIf VerID = 3 Then
                    SQL = SQL + "SELECT RID,GID,TEMPLATENAME,ICO,TEMPLATETYPE,TITLECOLOR FROM SYS_VIEW_TEMPLATE ORDER BY TEMPLATENUMBER ASC"
                End If
                CmdB.CommandText = SQL
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                Dim Rs As DbCommandExecuteResult = CmdB.Execute
                If Rs.ErrMsg = "" Then


                    ' Both tables must be taken out before ReaderResult is dropped, since the tree
                    ' builders read them for the rest of the control's life.
                    GroupTable = Rs.ReaderDataSet.Item(0)
                    TempTable = Rs.ReaderDataSet.Item(1)
                    Rs.ReaderResult = Nothing

                    GC.Collect()


                    Dim HP_P As New StackPanel
                    Dim IMG_ICO_P As New Image
                    Dim TBL_TXT_P As New TextBlock
                    Dim As_Color1 As SolidColorBrush = Application.Current.Resources("Foreground2")
                    Dim Tvi7 As New C1.WPF.C1TreeViewItem

                    IMG_ICO_P.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))

                    ' The group row whose PID is "-2" serves only as the icon source for the root
                    ' nodes; without it, or with a null ICO, the bundled group icon stays.
                    Dim RSs7 = From Row In GroupTable.Rows Where Row("PID") = "-2"
                    If RSs7.Count > 0 AndAlso RSs7(0)("ICO") IsNot Nothing Then
                        Dim BItmag As New BitmapImage
                        Dim Bytes() As Byte = CType(RSs7(0)("ICO"), Byte())
                        BItmag.BeginInit()
                        BItmag.StreamSource = New MemoryStream(Bytes)
                        BItmag.EndInit()
                        IMG_ICO_P.Source = BItmag
                    End If


                    TBL_TXT_P.Text = Application.Current.Resources("S_All")
                    TBL_TXT_P.Foreground = As_Color1
                    TBL_TXT_P.Margin = New Thickness(2, 0, 0, 0)
                    TBL_TXT_P.VerticalAlignment = VerticalAlignment.Center

                    HP_P.Children.Add(IMG_ICO_P)
                    HP_P.Children.Add(TBL_TXT_P)
                    HP_P.Orientation = Orientation.Horizontal

                    ' The root's tag "-1" is the PID that top-level groups carry, so
                    ' BuildingGroup("-1") hangs them here. Clicking this root strips it to "-",
                    ' which matches no template key.
                    Tvi7.Header = HP_P
                    Tvi7.Tag = "-1"
                    Tvi7.IsExpanded = True
                    Tvi7.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    TreeGroup.Items.Add(Tvi7)
                    BuildingGroup("-1", Tvi7)

                    ' Editions 1 and 2 get only the "all" tree; edition 3 also gets the second
                    ' root with the database-views node.
                    If VerID = 2 Then
                    ElseIf VerID = 3 Then
                        GroupOtherList()
                    End If

                Else
                    C1MessageBox.Show(Rs.ErrMsg, MsgT3 & "E0011", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            End If
            ' SQL placed in T_SQL before the control loads runs once, and the box is then emptied,
            ' so a later load does not run it again.
            If T_SQL.Text <> "" Then
                B_Exec_Click(B_Exec, New System.Windows.RoutedEventArgs)
                T_SQL.Text = ""
            End If

        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Walks GroupTable in GROUPNUMBER order and adds every row whose PID equals GID as a child of
    ''' Tr. Each child is filled depth-first: its subgroups first, then its templates, so subgroups
    ''' come before templates under a node. For example, groups A (PID -1) and B (PID A) with
    ''' template T in A give All &gt; A &gt; [B, T].
    ''' </summary>
    Private Sub BuildingGroup(ByVal GID As String, ByVal Tr As C1.WPF.C1TreeViewItem)
        Dim Tvi6 As C1.WPF.C1TreeViewItem
        For i = 1 To GroupTable.Rows.Count
            If GroupTable.Rows(i - 1).Item("PID") = GID Then
                Dim HP_P As New StackPanel
                Dim IMG_ICO_P As New Image
                Dim TBL_TXT_P As New TextBlock
                Dim As_Color1 As SolidColorBrush = Application.Current.Resources("Foreground2")
                Tvi6 = New C1.WPF.C1TreeViewItem

                IMG_ICO_P.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
                ' An ICO of one byte or less is not decoded and the default group icon stays.
                If GroupTable.Rows(i - 1).Item("ICO") IsNot Nothing Then
                    Dim BItmag As New BitmapImage
                    Dim Bytes() As Byte = CType(GroupTable.Rows(i - 1).Item("ICO"), Byte())
                    If Bytes.Length > 1 Then
                        BItmag.BeginInit()
                        BItmag.StreamSource = New MemoryStream(Bytes)
                        BItmag.EndInit()

                        IMG_ICO_P.Source = BItmag
                    End If
                End If

                TBL_TXT_P.Text = CStr(GroupTable.Rows(i - 1).Item("GROUPNAME"))
                TBL_TXT_P.Foreground = As_Color1
                TBL_TXT_P.Margin = New Thickness(2, 0, 0, 0)
                TBL_TXT_P.VerticalAlignment = VerticalAlignment.Center

                HP_P.Children.Add(IMG_ICO_P)
                HP_P.Children.Add(TBL_TXT_P)
                HP_P.Orientation = Orientation.Horizontal

                Tvi6.Header = HP_P
                ' The "G" suffix marks a group node; BuildingTemp and the click handlers drop the
                ' last character to recover the GID.
                Tvi6.Tag = GroupTable.Rows(i - 1).Item("GID") + "G"
                Tvi6.IsExpanded = False
                Tvi6.IsTabStop = True
                Tvi6.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Tr.Items.Add(Tvi6)
                BuildingGroup(CStr(GroupTable.Rows(i - 1).Item("GID")), Tvi6)
                BuildingTemp(Tvi6)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Reads the GID from the group node's tag and adds one leaf per template row with that GID,
    ''' kept in TEMPLATENUMBER order. Any error is caught here and reported as E0013. The tree build
    ''' then goes on, so one bad template row can leave later nodes unbuilt.
    ''' </summary>
    Private Sub BuildingTemp(ByVal Tvi As C1.WPF.C1TreeViewItem)
        Try

            ' The tag is GID & "G"; dropping its last character gives the GID, e.g. "12G" gives
            ' "12".
            Dim GID As String = Left(Tvi.Tag, Tvi.Tag.Length - 1)

            Dim RSs7 = From Row In TempTable.Rows Where Row("GID") = GID
            Dim Tvi7 As C1.WPF.C1TreeViewItem
            Dim RId, RName As String, TType As Integer
            For i = 1 To RSs7.Count
                RId = RSs7(i - 1)("RID").ToString
                RName = CStr(RSs7(i - 1)("TEMPLATENAME"))
                TType = CInt(RSs7(i - 1)("TEMPLATETYPE"))

                Dim HP_P As New StackPanel
                Dim IMG_ICO_P As New Image
                Dim TBL_TXT_P As New TextBlock
                Dim As_Color1 As SolidColorBrush = Application.Current.Resources("Foreground2")
                Tvi7 = New C1.WPF.C1TreeViewItem


                ' The default icon follows TEMPLATETYPE: 1 Excel, 2 OLAP, 3 chart. Any other type
                ' gets no default image unless the row has its own icon.
                If TType = 1 Then
                    IMG_ICO_P.Source = New BitmapImage(New Uri("/Image/ExcelICO.png", UriKind.Relative))
                ElseIf TType = 2 Then
                    IMG_ICO_P.Source = New BitmapImage(New Uri("/Image/OlapICO.png", UriKind.Relative))
                ElseIf TType = 3 Then
                    IMG_ICO_P.Source = New BitmapImage(New Uri("/Image/ChartICO.png", UriKind.Relative))
                End If


                If RSs7(i - 1)("ICO") IsNot Nothing Then
                    Dim BItmag As New BitmapImage
                    Dim Bytes() As Byte = CType(RSs7(i - 1)("ICO"), Byte())
                    If Bytes.Length > 1 Then
                        BItmag.BeginInit()
                        BItmag.StreamSource = New MemoryStream(Bytes)
                        BItmag.EndInit()
                        IMG_ICO_P.Source = BItmag
                    End If
                End If


                TBL_TXT_P.Text = RName

                ' TITLECOLOR is read as "a,r,g,b" in decimal, e.g. "255,200,0,0" gives an opaque
                ' red title. A null or empty value falls back to the theme's Foreground2 brush.
                If RSs7(i - 1)("TITLECOLOR") IsNot Nothing Then

                    If RSs7(i - 1)("TITLECOLOR") <> "" Then
                        Dim Bgs() As String = Split(RSs7(i - 1)("TITLECOLOR"), ",")
                        TBL_TXT_P.Foreground = New SolidColorBrush(Color.FromArgb(Bgs(0), Bgs(1), Bgs(2), Bgs(3)))
                    Else
                        TBL_TXT_P.Foreground = As_Color1
                    End If

                Else
                    TBL_TXT_P.Foreground = As_Color1
                End If

                TBL_TXT_P.Margin = New Thickness(2, 0, 0, 0)
                TBL_TXT_P.VerticalAlignment = VerticalAlignment.Center

                HP_P.Children.Add(IMG_ICO_P)
                HP_P.Children.Add(TBL_TXT_P)
                HP_P.Orientation = Orientation.Horizontal

                Tvi7.Header = HP_P
                ' The "T" suffix marks a template node; TreeGroup_ItemClick strips it and uses the
                ' RID to query SYS_TABLE.
                Tvi7.Tag = RId & "T"
                Tvi7.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Tvi.Items.Add(Tvi7)
            Next
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E0013", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a second top-level root, labelled from C_Dict026, that carries the same "-1" tag as the
    ''' main root and holds the single database-views node.
    ''' </summary>
    Private Sub GroupOtherList()

        Dim HP_P As New StackPanel
        Dim IMG_ICO_P As New Image
        Dim TBL_TXT_P As New TextBlock
        Dim As_Color1 As SolidColorBrush = Application.Current.Resources("Foreground2")
        Dim Tvi7 As New C1.WPF.C1TreeViewItem

        IMG_ICO_P.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
        Dim RSs7 = From Row In GroupTable.Rows Where Row("PID") = "-2"
        If RSs7.Count > 0 AndAlso RSs7(0)("ICO") IsNot Nothing Then
            Dim BItmag As New BitmapImage
            Dim Bytes() As Byte = CType(RSs7(0)("ICO"), Byte())
            BItmag.BeginInit()
            BItmag.StreamSource = New MemoryStream(Bytes)
            BItmag.EndInit()
            IMG_ICO_P.Source = BItmag
        End If

        TBL_TXT_P.Text = Application.Current.Resources("C_Dict026")
        TBL_TXT_P.Foreground = As_Color1
        TBL_TXT_P.Margin = New Thickness(1, 0, 0, 0)

        HP_P.Children.Add(IMG_ICO_P)
        HP_P.Children.Add(TBL_TXT_P)

        HP_P.Orientation = Orientation.Horizontal

        Tvi7.Header = HP_P
        Tvi7.Tag = "-1"
        Tvi7.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Tvi7.IsExpanded = True
        TreeGroup.Items.Add(Tvi7)

        GroupOtherChild(Tvi7)
    End Sub

    ''' <summary>
    ''' Adds the node that lists database views. It uses a fixed grey text colour instead of the
    ''' theme brush.
    ''' </summary>
    Private Sub GroupOtherChild(C As C1.WPF.C1TreeViewItem)

        Dim HP_P As New StackPanel
        Dim IMG_ICO_P As New Image
        Dim TBL_TXT_P As New TextBlock

        Dim As_Color1 As New SolidColorBrush
        Dim Tvi7 As New C1.WPF.C1TreeViewItem

        As_Color1.Color = Color.FromArgb(255, 88, 88, 88)

        IMG_ICO_P.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
        Dim RSs7 = From Row In GroupTable.Rows Where Row("PID") = "-2"
        If RSs7.Count > 0 AndAlso RSs7(0)("ICO") IsNot Nothing Then
            Dim BItmag As New BitmapImage
            Dim Bytes() As Byte = CType(RSs7(0)("ICO"), Byte())
            BItmag.BeginInit()
            BItmag.StreamSource = New MemoryStream(Bytes)
            BItmag.EndInit()
            IMG_ICO_P.Source = BItmag
        End If

        TBL_TXT_P.Text = Application.Current.Resources("C_Dict025")
        TBL_TXT_P.Foreground = As_Color1
        TBL_TXT_P.Margin = New Thickness(1, 0, 0, 0)

        HP_P.Children.Add(IMG_ICO_P)
        HP_P.Children.Add(TBL_TXT_P)

        HP_P.Orientation = Orientation.Horizontal

        Tvi7.Header = HP_P
        ' TreeGroup_ItemClick and B_View_Click drop the last character of this tag and compare the
        ' rest with the same constant cut short by one character, which is how this node is told
        ' apart from group and template keys.
        Tvi7.Tag = "BAFE5928-5350-49F6-9A12-21E1C0A58309"
        Tvi7.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Tvi7.IsExpanded = True
        C.Items.Add(Tvi7)
    End Sub

    ''' <summary>
    ''' Every click first clears both grids and TT/TF, so fields and checks from the previous node
    ''' cannot leak into Generate. It then loads the table list for the clicked node, with each
    ''' row's OPT starting unchecked.
    ''' </summary>
    Private Sub TreeGroup_ItemClick(sender As Object, e As C1.WPF.SourcedEventArgs) Handles TreeGroup.ItemClick
        Try
            GridTable.ItemsSource = Nothing
            GridField.ItemsSource = Nothing
            TT = Nothing
            TF = Nothing
            ClearCmdB()

            Dim GID As String = Left(CStr(TreeGroup.SelectedItem.Tag), CInt(TreeGroup.SelectedItem.Tag.Length - 1))
            If GID = "BAFE5928-5350-49F6-9A12-21E1C0A5830" Then
                ' For the views node, the list comes from the SQL Server catalog: every view in
                ' schema DBO, with the object id as TID and the name as both name and alias.
                CmdB.CommandText = "SELECT '0' AS OPT,OBJECT_ID AS TID,V.[NAME] AS TABLENAME,V.[NAME] AS TABLEALIAS,S.[NAME] AS [SCHEMA] FROM SYS.VIEWS AS V,SYS.SCHEMAS AS S WHERE V.SCHEMA_ID = S.SCHEMA_ID AND S.[NAME] = 'DBO'"
            Else
                ' Group and template tags both strip to a key that is matched against
                ' SYS_TABLE.RID; single quotes are doubled so that the key stays a literal.
                CmdB.CommandText = "SELECT '0' AS OPT,TID,TABLENAME,TABLEALIAS FROM SYS_TABLE WHERE RID='" & Replace(GID, "'", "''") & "' ORDER BY TABLETYPE,SEQ"
            End If

            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader

            Dim Rs As DbCommandExecuteResult = CmdB.Execute
            If Rs.ErrMsg = "" Then
                TT = Rs.ReaderResult
                GridTable.ItemsSource = TT.Rows
                Rs.ReaderResult = Nothing
            Else
                C1MessageBox.Show(Rs.ErrMsg, MsgT3 & "E0014", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E0014", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub



    ''' <summary>
    ''' Builds an IN list from the checked table rows and loads their fields into GridField and TF.
    ''' If no table is checked, no query runs and the field grid is left empty.
    ''' </summary>
    Private Sub B_View_Click(sender As Object, e As RoutedEventArgs) Handles B_View.Click
        Try

            Dim TIDs As String = ""
            Dim GID As String = Left(CStr(TreeGroup.SelectedItem.Tag), CInt(TreeGroup.SelectedItem.Tag.Length - 1))
            GridField.ItemsSource = Nothing
            For IT = 1 To GridTable.Rows.Count
                If GridTable.Rows(IT - 1).DataItem("OPT") = True Then
                    ' View ids are numeric object ids and go in bare; dictionary TIDs are quoted
                    ' with quotes doubled. Each item ends with a comma.
                    If GID = "BAFE5928-5350-49F6-9A12-21E1C0A5830" Then
                        TIDs = TIDs & GridTable.Rows(IT - 1).DataItem("TID").ToString & ","
                    Else
                        TIDs = TIDs & "'" & Replace(GridTable.Rows(IT - 1).DataItem("TID").ToString, "'", "''") & "',"
                    End If
                End If
            Next

            If TIDs <> "" Then
                ClearCmdB()
                If GID = "BAFE5928-5350-49F6-9A12-21E1C0A5830" Then
                    ' The closing 0 ends the comma list: ids 5 and 7 give "IN (5,7,0)". FID is
                    ' returned empty for views.
                    CmdB.CommandText = "SELECT '0' AS OPT,'' AS FID,C.NAME AS FIELDNAME,C.NAME AS FIELDALIAS FROM SYS.COLUMNS C WHERE C.OBJECT_ID IN (" & TIDs & "0)"
                Else
                    ' The closing '' ends the quoted list: keys a and b give "IN ('a','b','')".
                    CmdB.CommandText = "SELECT '0' AS OPT,FID,FIELDNAME,FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE TID IN (" & TIDs & "'') ORDER BY TABLETYPE,SEQ"
                End If

                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader

                Dim Rs As DbCommandExecuteResult = CmdB.Execute
                If Rs.ErrMsg = "" Then
                    TF = Rs.ReaderResult
                    GridField.ItemsSource = TF.Rows
                Else
                    TF = Nothing
                    C1MessageBox.Show(Rs.ErrMsg, MsgT3 & "E0015", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If

                Rs.ReaderResult = Nothing
                GC.Collect()
            End If


        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E0015", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' LoadPB's visibility acts as the busy flag. A click while it is shown does nothing, and every
    ''' path below hides it again.
    ''' </summary>
    Private Sub B_Exec_Click(sender As Object, e As RoutedEventArgs) Handles B_Exec.Click
        If T_SQL.Text = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Dict021"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If LoadPB.Visibility <> Visibility.Visible Then

            Try
                ClearCmdB()
                LoadPB.IsIndeterminate = True
                LoadPB.Visibility = Windows.Visibility.Visible
                CmdB.CommandText = T_SQL.Text
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader

                Dim Rs As DbCommandExecuteResult = CmdB.Execute
                If Rs.ErrMsg = "" Then


                    ' Each run replaces the result area with a fresh read-only grid rather than
                    ' reusing the old one, so the columns always follow the new result.
                    GridQY.Children.Clear()

                    Dim grd As New C1.WPF.DataGrid.C1DataGrid()

                    grd.CanUserAddRows = False
                    grd.SelectionMode = C1.WPF.DataGrid.DataGridSelectionMode.SingleRow
                    ' A statement that returns no rows (UPDATE, DELETE) ran as well; it leaves the grid empty.
                    If Rs.ReaderResult IsNot Nothing Then grd.ItemsSource = Rs.ReaderResult.ToObjectList
                    grd.Margin = New Thickness(0)
                    GridQY.Children.Add(grd)

                    Rs.ReaderResult = Nothing

                    LoadPB.Visibility = Windows.Visibility.Collapsed
                    LoadPB.IsIndeterminate = False
                    GC.Collect()

                    ' The results tab is selected only on success; on error the user stays where
                    ' the SQL can be edited.
                    TI2.IsSelected = True
                Else
                    C1MessageBox.Show(Rs.ErrMsg, MsgT3 & "E0016", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    LoadPB.Visibility = Windows.Visibility.Collapsed
                    LoadPB.IsIndeterminate = False
                End If
            Catch ex As Exception
                ' The exception text is not shown; only the generic C_Dict024 message appears.
                C1MessageBox.Show(Application.Current.Resources("C_Dict024"), MsgT3 & "E0017", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                LoadPB.Visibility = Windows.Visibility.Collapsed
                LoadPB.IsIndeterminate = False
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Composes a query from the checked rows of TT and TF and writes it into T_SQL without running
    ''' it. Checked fields become "FIELDNAME As FIELDALIAS" items; with no fields listed or none
    ''' checked, it selects *.
    ''' </summary>
    Private Sub B_Generate_Click(sender As Object, e As RoutedEventArgs) Handles B_Generate.Click
        Dim TNames As String = ""
        Dim CMS As String = ""

        If TT Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Dict020"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim SQLS As String

        If TF IsNot Nothing Then

            Dim RSS = From Row In TF.Rows Where Row("OPT") = True


            SQLS = "Select "

            ' The last checked field gets no trailing comma, e.g. fields a, b with aliases x, y
            ' give "Select a As x,b As y".
            For ir = 1 To RSS.Count
                If ir = RSS.Count Then
                    SQLS = SQLS & RSS(ir - 1)("FIELDNAME").ToString & " As " & RSS(ir - 1)("FIELDALIAS").ToString
                Else
                    SQLS = SQLS & RSS(ir - 1)("FIELDNAME").ToString & " As " & RSS(ir - 1)("FIELDALIAS").ToString & ","
                End If
            Next


            If RSS.Count = 0 Then
                SQLS = "Select * "
            End If
        Else
            SQLS = "Select * "
        End If

        ' Checked tables are joined to the first checked table on their ID columns. For A, B, C:
        ' at ir=1, CMS gets " And A.ID = B.ID " and TNames "A,"; at ir=2, " And A.ID = C.ID " and
        ' "A,B,"; at ir=3, TNames ends as "A,B,C". A single table gives just its name.
        Dim RS2 = From Row In TT.Rows Where Row("OPT") = True

        SQLS = SQLS & " From "

        For ir = 1 To RS2.Count
            If RS2.Count = 1 Then
                TNames = RS2(0)("TABLENAME").ToString
            ElseIf ir = RS2.Count Then
                TNames = TNames & RS2(ir - 1)("TABLENAME").ToString
            Else

                CMS = CMS & " And " & RS2(0)("TABLENAME").ToString & ".ID = "
                CMS = CMS & RS2(ir)("TABLENAME").ToString & ".ID "
                TNames = TNames & RS2(ir - 1)("TABLENAME").ToString & ","
            End If
        Next

        ' "Where 1=1" lets each join condition start with " And" whatever their number. The editor
        ' tab is then selected so the user can review or run the query.
        T_SQL.Text = SQLS & TNames & " Where 1=1 " & CMS
        TI1.IsSelected = True
    End Sub

    ''' <summary>
    ''' Sets every listed field's OPT to the check box state. Its effect shows in GridField and in
    ''' the next Generate, since both read TF's rows.
    ''' </summary>
    Private Sub IsAll_Click(sender As Object, e As RoutedEventArgs) Handles IsAll.Click
        If Not TF Is Nothing Then
            For i = 1 To TF.Rows.Count
                TF.Rows(i - 1)("OPT") = IsAll.IsChecked
            Next
        End If

    End Sub

    ''' <summary>
    ''' Looks for an exact match of the text in any of table name, table alias, field name or field
    ''' alias, and shows the hits in the result grid. It uses the same busy flag as Exec.
    ''' </summary>
    Private Sub B_Find_Click(sender As Object, e As RoutedEventArgs) Handles B_Find.Click
        If T_Find.Text = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Dict019"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If LoadPB.Visibility <> Visibility.Visible Then
            Try
                ClearCmdB()
                LoadPB.IsIndeterminate = True
                LoadPB.Visibility = Windows.Visibility.Visible
                ' The column headings come from the P_Dict resources, so their text sets the
                ' headings of the result grid.
                CmdB.CommandText = "SELECT TABLENAME AS " & Application.Current.Resources("P_Dict010") & ",TABLEALIAS AS " & Application.Current.Resources("P_Dict010") & Application.Current.Resources("P_Dict011") & ",FIELDNAME AS " & Application.Current.Resources("P_Dict013") & ",FIELDALIAS AS " & Application.Current.Resources("P_Dict013") & Application.Current.Resources("P_Dict011") & " FROM SYS_VIEW_TABLEFIELD  WHERE TABLENAME='" & Replace(T_Find.Text, "'", "''") & "' OR TABLEALIAS='" & Replace(T_Find.Text, "'", "''") & "' OR FIELDNAME = '" & Replace(T_Find.Text, "'", "''") & "' OR FIELDALIAS ='" & Replace(T_Find.Text, "'", "''") & "' ORDER BY SEQ"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader

                Dim Rs As DbCommandExecuteResult = CmdB.Execute
                If Rs.ErrMsg = "" Then

                    GridQY.Children.Clear()
                    Dim grd As New C1.WPF.DataGrid.C1DataGrid()
                    grd.CanUserAddRows = False
                    grd.SelectionMode = C1.WPF.DataGrid.DataGridSelectionMode.SingleRow
                    grd.ItemsSource = Rs.ReaderResult.ToObjectList
                    grd.Margin = New Thickness(0)
                    GridQY.Children.Add(grd)
                    Rs.ReaderResult = Nothing
                    GC.Collect()
                    LoadPB.Visibility = Windows.Visibility.Collapsed
                    LoadPB.IsIndeterminate = False
                    TI2.IsSelected = True
                Else
                    C1MessageBox.Show(Rs.ErrMsg, MsgT3 & "E0018", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    LoadPB.Visibility = Windows.Visibility.Collapsed
                    LoadPB.IsIndeterminate = False
                End If
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3 & "E0019", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                LoadPB.Visibility = Windows.Visibility.Collapsed
                LoadPB.IsIndeterminate = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Empty-box check aside, only the selected part of T_SQL is copied, and the copied message
    ''' shows whether or not any text was selected.
    ''' </summary>
    Private Sub B_Copy_Click(sender As Object, e As RoutedEventArgs) Handles B_Copy.Click
        If T_SQL.Text = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Dict017"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Clipboard.SetText(T_SQL.SelectedText)
        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Dict018"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Check)
    End Sub

    ''' <summary>
    ''' The clipboard text replaces the current selection, or is inserted at the caret if nothing is
    ''' selected.
    ''' </summary>
    Private Sub B_Paste_Click(sender As Object, e As RoutedEventArgs) Handles B_Paste.Click
        T_SQL.Focus()
        T_SQL.SelectedText = Clipboard.GetText
    End Sub

    Private Sub B_CreateView_Click(sender As Object, e As RoutedEventArgs) Handles B_CreateView.Click
        If T_SQL.Text = "" Then
            C1MessageBox.Show(Application.Current.Resources("C_Dict014"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The view's name is asked for; OK creates it over the SQL as it stands and closes the
        ' prompt, an error keeps the prompt open.
        Dim CW As New C1Window
        Dim PP As New Prompt
        CW.Style = Application.Current.Resources("C1WindowStyle")
        CW.Header = MsgT1
        PP.W = CW
        PP.Type = 1
        PP.BT = "视图名称："
        PP.NR = ""
        AddHandler PP.OKButton.Click, Sub(s1 As Object, e1 As RoutedEventArgs)
                                          ' A blank name does nothing and leaves the prompt open.
                                          If PP.T_NR.Text.Trim = "" Then Exit Sub
                                          ClearCmdB()
                                          ' The name goes in double quotes with embedded quotes
                                          ' doubled, so that it stays one identifier; the SQL body
                                          ' is used as typed.
                                          CmdB.CommandText = "CREATE VIEW """ & Replace(PP.T_NR.Text.Trim, """", """""") & """ AS " & T_SQL.Text
                                          CmdB.CommandType = DbCommandType.Text
                                          CmdB.ExecuteType = DbExecuteType.NonQuery
                                          Dim Rs As DbCommandExecuteResult = CmdB.Execute
                                          If Rs.ErrMsg = "" Then
                                              CW.Close()
                                              C1MessageBox.Show("视图创建完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                                          Else
                                              C1MessageBox.Show(Rs.ErrMsg, MsgT3 & "E0020", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                          End If
                                      End Sub
        CW.Content = PP
        CW.ShowMaximizeButton = False
        CW.ShowMinimizeButton = False
        CW.IsResizable = False
        CW.CenterOnScreen()
        CW.ShowModal()
    End Sub
End Class
