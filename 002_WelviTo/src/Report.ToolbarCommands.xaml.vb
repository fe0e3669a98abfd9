' Handlers for the Report page's tree menu and list toolbar. Each one reads the current selection
' from the template tree in GridGT or the record grid in GridQY and checks it. If the selection is
' unsuitable it shows a localized warning from the application resources; otherwise it opens a
' C1Window hosting a child control, which gets the IDs it needs plus the window itself (W). A tree
' node's Tag is an ID followed by one suffix character, where "G" marks a group, and the ID is the
' Tag without that last character. Every window here is modal except the task list, which is kept
' single through ChildTL; shared state also includes RID, the F1/F2 pair behind find-next, IDS and
' the grid's Tag holding the full list for paging. Refresh and advanced search reload the list
' through BuildingSQLView and then run IsPage_Click again, so paging applies to the new rows.
Imports System
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Collections.ObjectModel
Imports System.Data.Wpf.Sqlite
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Partial Public Class Report
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Copies the selected template. Groups (suffix "G") and nodes whose Tag ends in "1" are
    ''' refused with the same message, and GetTempUID must pass for the stripped ID. PartingTree's
    ''' position-5 value picks ReportCopy's TempType: "2" stops with an information message before
    ''' any window opens, and a value other than "1", "2" or "3" leaves TempType at its default.
    ''' </summary>
    Private Sub CopyTempItem_Click(sender As Object, e As RoutedEventArgs)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        If TV.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report097"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
        Else
            If Right(TV.SelectedItem.Tag, 1) = "G" Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report098"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Else
                If Right(TV.SelectedItem.Tag, 1) = "1" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report098"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
                Else
                    With TV.SelectedItem
                        ' This sets the page's class-level RID, not a local, so the ID outlives
                        ' the handler. A Tag of "A12X" gives "A12".
                        RID = Left(.Tag, .Tag.Length - 1)
                    End With
                    If GetTempUID(RID) = False Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report099"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    Dim W As New C1.WPF.C1Window
                    Dim CS As New ReportCopy
                    W.Style = Application.Current.Resources("C1WindowStyle")
                    ' The window's Tag starts as the template ID, but the Closed handler below
                    ' compares it with True, so the tree reloads only if the dialog has replaced
                    ' it with True.
                    W.Tag = RID
                    If PartingTree(TV.SelectedItem, 5) = "1" Then
                        CS.TempType = 1
                    ElseIf PartingTree(TV.SelectedItem, 5) = "2" Then
                        CS.TempType = 2
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report100"), MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                        Exit Sub
                    ElseIf PartingTree(TV.SelectedItem, 5) = "3" Then
                        CS.TempType = 3
                    End If
                    CS.W = W
                    CS.Width = 365
                    CS.Height = 240
                    W.Content = CS
                    W.ShowMaximizeButton = False
                    W.ShowMinimizeButton = False
                    W.IsResizable = False
                    W.Header = CStr(Application.Current.Resources("P_Report005"))
                    W.CenterOnScreen()
                    AddHandler W.Closed, Sub(s1, e1)
                                           Try
                                               ' Comparing a Tag that still holds a non-Boolean
                                               ' string with True throws an InvalidCastException;
                                               ' the empty Catch swallows it, and the tree is
                                               ' simply not reloaded.
                                               If s1.Tag = True Then InitializeTree(False)
                                           Catch ex As Exception
                                           End Try
                                       End Sub
                    W.ShowModal()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens ChildOutput in mode 5 for the selected template. Unlike copying, group nodes are
    ''' accepted here and passed as GYN "G", with other nodes passed as "T". Tags ending in "1" are
    ''' refused, and position-5 values "2" and "3" get the information message instead of a window.
    ''' </summary>
    Private Sub OutTempItem_Click(sender As Object, e As RoutedEventArgs)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        If TV.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report097"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
        Else
            If Right(TV.SelectedItem.Tag, 1) = "1" Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report098"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Else
                If PartingTree(TV.SelectedItem, 5) = "2" Or PartingTree(TV.SelectedItem, 5) = "3" Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report100"), MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                    Exit Sub
                End If
                With TV.SelectedItem
                    RID = Left(.Tag, .Tag.Length - 1)
                End With
                If GetTempUID(RID) = False Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report141"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
                Else
                    Dim W As New C1.WPF.C1Window
                    Dim CS As New ChildOutput
                    W.Style = Application.Current.Resources("C1WindowStyle")
                    CS.Type = 5
                    CS.RID = RID
                    If Right(TV.SelectedItem.Tag, 1) = "G" Then
                        CS.GYN = "G"
                    Else
                        CS.GYN = "T"
                    End If
                    CS.W = W
                    W.Width = 768
                    W.Height = 450
                    W.Content = CS
                    W.ShowMaximizeButton = True
                    W.ShowMinimizeButton = False
                    W.Header = "导出导入模板"
                    W.CenterOnScreen()
                    W.ShowModal()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens ChildTemplate for a group only. Anything else, including no selection, gets the same
    ''' C_Report096 warning, and GID is the group's Tag minus its "G".
    ''' </summary>
    Private Sub TempListItem_Click(sender As Object, e As RoutedEventArgs)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        If TV.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report096"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
        Else
            If Right(TV.SelectedItem.Tag, 1) <> "G" Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report096"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Else
                Dim W As New C1.WPF.C1Window
                Dim CS As New ChildTemplate
                W.Style = Application.Current.Resources("C1WindowStyle")
                CS.GID = Left(TV.SelectedItem.Tag, TV.SelectedItem.Tag.Length - 1)
                CS.W = W
                W.Content = CS
                W.ShowMaximizeButton = False
                W.ShowMinimizeButton = False
                W.IsResizable = False
                W.Header = CStr(Application.Current.Resources("P_Report007"))
                W.CenterOnScreen()
                W.ShowModal()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter runs a find-next over the tree. F1 holds the last text that matched and F2 the node
    ''' texts already visited. Typing different text clears F2 so the search starts over, while
    ''' Enter with the same text moves on to the next unvisited match. Only the first root item's
    ''' subtree is searched, and focus returns to the search box.
    ''' </summary>
    Private Sub FindTempItem_Key(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
            If sender.Text <> F1 Then F2.Clear()
            GetTempItem(TV.Items(0), sender.Text)
            sender.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search under TVI for a node whose header text (the second child of its
    ''' StackPanel header) contains FV and is not yet in F2. Each child is tested first and, failing
    ''' that, its own subtree is searched before the next sibling. A hit selects the node and
    ''' expands every ancestor as the recursion unwinds.
    ''' </summary>
    Private Function GetTempItem(ByVal TVI As C1.WPF.C1TreeViewItem, ByVal FV As String) As Boolean
        Try
            Dim I As Integer
            For I = 1 To TVI.Items.Count
                Dim TB As TextBlock = CType(TVI.Items(I - 1).Header, StackPanel).Children(1)
                ' Visited nodes are keyed by their text, so when two nodes share a text only the
                ' first one found is ever selected. Once every match is in F2 the function returns
                ' False, and further Enters with the same text find nothing until the text
                ' changes.
                If InStr(TB.Text, FV) > 0 And F2.Contains(TB.Text) = False Then
                    TVI.Items(I - 1).IsSelected = True
                    TVI.IsExpanded = True
                    F1 = FV
                    F2.Add(TB.Text, TB.Text)
                    Return True
                Else
                    If TVI.HasItems Then
                        If GetTempItem(TVI.Items(I - 1), FV) Then
                            TVI.IsExpanded = True
                            Return True
                        End If
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The menu entries reuse the toolbar handlers, passing fresh event args.
    ''' </summary>
    Private Sub EditItem_Click(sender As Object, e As RoutedEventArgs)
        B_Edit_Click(sender, New RoutedEventArgs)
    End Sub

    Private Sub DelItem_Click(sender As Object, e As RoutedEventArgs)
        B_Del_Click(sender, New RoutedEventArgs)
    End Sub

    Private Sub ViewItem_Click(sender As Object, e As RoutedEventArgs)
        B_View_Click(sender, New RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Exports through ChildOutput mode 1. ID becomes a quoted, comma-separated list of the
    ''' selected rows' IDs.
    ''' </summary>
    Private Sub ExcelOut()
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        Dim W As New C1.WPF.C1Window
        Dim OT As New ChildOutput
        W.Style = Application.Current.Resources("C1WindowStyle")
        OT.Type = 1
        OT.RID = GetTreeID(TV)
        If Not DV.DataView.SelectedItems Is Nothing Then
            Dim Cou As Integer = DV.DataView.SelectedItems.Count
            Dim I As Integer
            For I = 1 To Cou
                OT.ID &= "'" & DV.DataView.SelectedItems(I - 1).Item("ID").ToString & "',"
            Next
            ' With rows 7 and 9 selected, the loop builds "'7','9'," and Left drops the final
            ' comma, giving "'7','9'".
            If Not OT.ID Is Nothing Then OT.ID = Left(OT.ID, OT.ID.Length - 1)
        End If
        ' The ID list is built before this check, but a missing template (GetTreeID returning "")
        ' still stops before any window opens.
        If OT.RID = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report094"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        OT.W = W
        W.Width = 768
        W.Height = 450
        W.Content = OT
        W.ShowMaximizeButton = True
        W.ShowMinimizeButton = False
        W.Header = CStr(Application.Current.Resources("C_Report095"))
        W.CenterOnScreen()
        W.ShowModal()
    End Sub

    ''' <summary>
    ''' Imports through ChildOutput mode 2. Only the focused row's ID is passed, and a row is
    ''' optional: only a selected template is required.
    ''' </summary>
    Private Sub ExcelIn()
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        Dim W As New C1.WPF.C1Window
        Dim OT As New ChildOutput
        W.Style = Application.Current.Resources("C1WindowStyle")
        OT.Type = 2
        OT.RID = GetTreeID(TV)
        If Not DV.DataView.SelectedItem Is Nothing Then OT.ID = DV.DataView.SelectedItem.Item("ID").ToString
        If OT.RID = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report092"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        OT.W = W
        W.Width = 768
        W.Height = 450
        W.Content = OT
        W.ShowMaximizeButton = True
        W.ShowMinimizeButton = False
        W.Header = CStr(Application.Current.Resources("C_Report093"))
        W.CenterOnScreen()
        W.ShowModal()
    End Sub

    ''' <summary>
    ''' Opens the task list modelessly with W.Show, so the page stays usable. ChildTL doubles as an
    ''' is-open flag: while that window exists this handler does nothing. The Closed handler clears
    ''' ChildTL so the next call can open a new one. CRRID is the selected row's ID, or "" when no
    ''' row is selected.
    ''' </summary>
    Private Sub TaskHandle()
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        If ChildTL Is Nothing Then
            Dim TID As String = ""
            If Not DV.DataView.SelectedItem Is Nothing Then TID = DV.DataView.SelectedItem.Item("ID").ToString
            Dim W As New C1.WPF.C1Window
            W.Style = Application.Current.Resources("C1WindowStyle")
            ChildTL = New ChildTaskList
            ChildTL.CRID = GetTreeID(TV)
            ChildTL.CRRID = TID
            ChildTL.W = W
            W.Content = ChildTL
            W.Width = 900
            W.Height = 520
            W.ShowMaximizeButton = True
            W.ShowMinimizeButton = False
            W.IsResizable = True
            W.Header = CStr(Application.Current.Resources("C_HOME014"))
            W.CenterOnScreen()
            AddHandler W.Closed, Sub(s6, e6) ChildTL = Nothing
            W.Show()
        End If

    End Sub

    ''' <summary>
    ''' Shows workflow progress for the selected record in ChildProgress. The selected item must be
    ''' a data row, not a plain string, and must carry a non-empty WFID; RRID is the row's ID.
    ''' </summary>
    Private Sub TaskProg()
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        If DV.DataView.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report090"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            If DV.DataView.SelectedItem.GetType.ToString = "System.String" Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report088"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        If DV.DataView.SelectedItem.item("WFID") Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report091"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            If DV.DataView.SelectedItem.item("WFID") = "" Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report091"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        Dim W As New C1.WPF.C1Window
        Dim WFP As New ChildProgress
        W.Style = Application.Current.Resources("C1WindowStyle")
        WFP.RRID = DV.DataView.SelectedItem.Item("ID").ToString
        WFP.W = W
        W.Content = WFP
        W.Width = 920
        W.Height = 570
        W.CenterOnScreen()
        W.Header = CStr(Application.Current.Resources("P_Report025"))
        W.ShowMinimizeButton = False
        W.ShowModal()

    End Sub

    ''' <summary>
    ''' Edits the workflow of the selected record in ChildWorkFlow with TP 2. It runs only when
    ''' SysLang is "zh-Hans" and shows C_Support otherwise. The row checks match TaskProg's but use
    ''' messages C_Report087 to 089, and RID comes from the tree rather than the row.
    ''' </summary>
    Private Sub EditProg()
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        If SysLang <> "zh-Hans" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Support"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If DV.DataView.SelectedItem Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report087"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            If DV.DataView.SelectedItem.GetType.ToString = "System.String" Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report088"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If

        If DV.DataView.SelectedItem.item("WFID") Is Nothing Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report089"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            If DV.DataView.SelectedItem.item("WFID") = "" Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report089"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        Dim W As New C1.WPF.C1Window
        Dim RP As New ChildWorkFlow
        W.Style = Application.Current.Resources("C1WindowStyle")
        RP.RID = GetTreeID(TV)
        RP.WFID = DV.DataView.SelectedItem.Item("WFID").ToString
        RP.TP = 2
        RP.W = W
        W.Width = 960
        W.Height = 600
        W.Content = RP
        W.ShowMinimizeButton = False
        W.Header = CStr(Application.Current.Resources("P_Report026"))
        W.CenterOnScreen()
        W.ShowModal()
    End Sub


    '刷新
    ' The template's list is read again (with its tag, search and paging).
    Private Sub B_Refresh_Click(sender As Object, e As RoutedEventArgs)
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        ' Returns without any message when no template is selected, a group is selected, or the
        ' node's position-6 value converts to False.
        If TV.SelectedItem Is Nothing OrElse GetTreeType(TV) = "G" OrElse Not CBool(PartingTree(TV.SelectedItem, 6)) Then Exit Sub
        If BuildingSQLView(GetTreeID(TV), "", "") Then
            ' IsPage_Click takes up the reloaded rows, so a paged list restarts at page one. The
            ' details pane then follows its check box.
            IsPage_Click(DV.IsPage, e)
            ViewDetails(DV.IsDetails.IsChecked = True)
        End If
    End Sub

    Private Sub B_Design_Click(sender As Object, e As RoutedEventArgs)
        EditTemp()
    End Sub

    '高级查询
    ' AdvancedSearch's conditions (W.Tag, a table of them) narrow the list, see BuildingSQLView.
    Private Sub B_Search_Click(sender As Object, e As RoutedEventArgs)
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        ' Needs a non-group template whose T_DATA table is loaded, because its rows are the fields
        ' offered to AdvancedSearch with RTY 0.
        If TV.SelectedItem Is Nothing OrElse GetTreeType(TV) = "G" OrElse Ds.Tables.IndexOf("T_DATA") = -1 Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report031"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim RID As String = GetTreeID(TV)
        ' The callback runs only when the search window closes with OK. It stores the conditions
        ' on the search button's Tag, rebuilds the list and re-pages it. The template ID is read
        ' once beforehand and reused inside the callback.
        OpenSearch(0, Ds.Tables("T_DATA").Rows, Nothing, Sub(T)
                                                            DV.B_Search.Tag = T
                                                            If BuildingSQLView(RID, "", "") Then IsPage_Click(DV.IsPage, e)
                                                        End Sub)
    End Sub

    ''' <summary>
    ''' Opens AdvancedSearch (RTY 0 on the template's fields, 2 on the columns RFO) for the selected
    ''' template. Its Cancel empties RFL, so RFL still set when the window closes means OK: Done then
    ''' gets W.Tag, the conditions (Nothing when none were given).
    ''' </summary>
    Private Sub OpenSearch(ByVal RTY As Integer, ByVal RFL As DataRowCollection, ByVal RFO As C1.WPF.DataGrid.DataGridColumnCollection, ByVal Done As Action(Of Object))
        Dim TV As C1.WPF.C1TreeView = DirectCast(GridGT.Children(0), SCTreeView).TreeGroup
        Dim W As New C1.WPF.C1Window
        Dim AS1 As New AdvancedSearch
        W.Style = Application.Current.Resources("C1WindowStyle")
        AS1.W = W
        AS1.RID = GetTreeID(TV)
        AS1.RTY = RTY
        AS1.RFL = RFL
        AS1.RFO = RFO
        W.Content = AS1
        W.ShowMaximizeButton = False
        W.ShowMinimizeButton = False
        W.Header = "高级查询"
        W.CenterOnScreen()
        AddHandler W.Closed, Sub(s1, e1)
                                 ' A cancelled search never calls Done, so the caller's current
                                 ' conditions stay as they were.
                                 If AS1.RFL IsNot Nothing Then Done(W.Tag)
                             End Sub
        W.ShowModal()
    End Sub

    ''' <summary>
    ''' 分页
    ''' While IsPage is checked the list shows 100 records a page, and a page box beside the
    ''' check box picks the page. The whole list waits in the grid's Tag; a list read again since
    ''' (a new row collection) takes its place.
    ''' </summary>
    Private Sub IsPage_Click(sender As Object, e As RoutedEventArgs)
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        Dim SP As Panel = DV.IsPage.Parent
        ' Boxes from an earlier call are removed first, so repeated calls, including those from
        ' refresh and search, never stack page boxes, and unchecking leaves none.
        For Each Old As C1.WPF.C1NumericBox In SP.Children.OfType(Of C1.WPF.C1NumericBox).ToList
            SP.Children.Remove(Old)
        Next
        ' A DataRowCollection as ItemsSource means the list was just read, so it becomes the new
        ' full list. A paged List(Of Object) is left alone and the old Tag kept.
        If TypeOf DV.DataView.ItemsSource Is DataRowCollection Then DV.DataView.Tag = DV.DataView.ItemsSource
        ' With no list loaded yet there is nothing to page.
        If DV.DataView.Tag Is Nothing Then Exit Sub
        Dim Rows As List(Of Object) = CType(DV.DataView.Tag, IEnumerable).Cast(Of Object).ToList
        If DV.IsPage.IsChecked = True Then
            Dim NB As New C1.WPF.C1NumericBox
            NB.Width = 60
            NB.Minimum = 1
            ' The page count rounds up: 250 rows give Ceiling(2.5) = 3 pages, and an empty list
            ' still allows page 1.
            NB.Maximum = Math.Max(1, Math.Ceiling(Rows.Count / 100))
            NB.Format = "0"
            AddHandler NB.ValueChanged, Sub(s1, e1)
                                            ' If the grid was reloaded after this box was made,
                                            ' the captured Rows are stale. The whole method then
                                            ' runs again and rebuilds the box for the new list,
                                            ' showing page one.
                                            If TypeOf DV.DataView.ItemsSource Is DataRowCollection Then
                                                IsPage_Click(sender, e)
                                            Else
                                                ' Page n shows rows (n-1)*100 to n*100-1: page 3 of
                                                ' 250 rows skips 200 and shows the last 50.
                                                DV.DataView.ItemsSource = Rows.Skip(CInt(e1.NewValue - 1) * 100).Take(100).ToList
                                            End If
                                        End Sub
            SP.Children.Insert(SP.Children.IndexOf(DV.IsPage) + 1, NB)
            ' Checking the box starts on page one.
            DV.DataView.ItemsSource = Rows.Take(100).ToList
        Else
            ' When unchecked, the full stored list is shown again.
            DV.DataView.ItemsSource = DV.DataView.Tag
        End If
    End Sub

    '明细窗格
    ' IDS keeps the choice for the lists opened after.
    Private Sub IsDetails_Click(sender As Object, e As RoutedEventArgs)
        ' Only a checked box counts as True; an indeterminate (Nothing) state gives False.
        IDS = DirectCast(GridQY.Children(0), SCDataView).IsDetails.IsChecked = True
        ViewDetails(IDS)
    End Sub

    ''' <summary>
    ''' Each click flips the grid's CanUserGroup setting, turning user grouping on or off.
    ''' </summary>
    Private Sub DataGroup_Click(sender As Object, e As RoutedEventArgs)
        Dim DV As SCDataView = DirectCast(GridQY.Children(0), SCDataView)
        If DV.DataView.CanUserGroup Then
            DV.DataView.CanUserGroup = False
        Else
            DV.DataView.CanUserGroup = True
        End If
    End Sub

End Class
