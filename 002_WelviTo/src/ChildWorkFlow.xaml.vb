Imports System.Windows
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports Norritia.WPF.Flow

Partial Public Class ChildWorkFlow
    '关联窗口
    Public W As C1.WPF.C1Window
    '相关表的id（记录id）
    Public RID As String
    '相关的工作流模板或直接工作流实例的id
    Public WFID As String
    ''' <summary>
    ''' Any value other than 1 leaves the form and attachments hidden.
    ''' </summary>
    Public TP As Integer '只直接工作流（=1）显示流程表单、流程附件
    Private T, L, U, D, S As System.Data.Wpf.Sqlite.DataTable
    ''' <summary>
    ''' The entries of SYS_WORKFLOW.FW in their stored order, and the entry of each node and link
    ''' shown. Entries that are neither, or links whose ends are not found, are kept unshown.
    ''' </summary>
    Private Entries As New List(Of WorkFlowEntry)
    Private EntryOf As New Dictionary(Of Item, WorkFlowEntry)

    Private Sub ChildWorkFlow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RemoveHandler Me.Loaded, AddressOf ChildWorkFlow_Loaded
        ClearCmdB()
        CmdB.CommandText = "SELECT FW FROM SYS_WORKFLOW WHERE WFID=@WFID"
        CmdB.Parameters.AddWithValue("@WFID", WFID)
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CmdR As DbCommandExecuteResult = CmdB.Execute()
        If CmdR.ErrMsg <> "" Then
            C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        ElseIf CmdR.ReaderResult.Rows.Count = 0 Then
            C1MessageBox.Show(Application.Current.Resources("C_Report091"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Entries = WorkFlowEntry.Parse(CmdR.ReaderResult.Rows(0)("FW").ToString)
        ' A node without a stored place goes into rows of five.
        Dim ById As New Dictionary(Of String, Node), I As Integer = 0
        For Each Entry In Entries.Where(Function(X) X.IsNode)
            Dim N As New Node(If(Entry.GetNumber("Left"), 40 + (I Mod 5) * 170), If(Entry.GetNumber("Top"), 40 + (I \ 5) * 110),
                              If(Entry.GetNumber("Width"), 120), If(Entry.GetNumber("Height"), 40), Entry.GetValue(2), FlowView)
            FlowView.AddNode(N)
            EntryOf(N) = Entry
            ById(Entry.GetValue(1)) = N
            I += 1
        Next
        For Each Entry In Entries.Where(Function(X) X.IsLink AndAlso ById.ContainsKey(X.GetValue(1)) AndAlso ById.ContainsKey(X.GetValue(2)))
            Dim K As New Link(ById(Entry.GetValue(1)), ById(Entry.GetValue(2)), Entry.Condition, FlowView)
            FlowView.AddLink(K)
            EntryOf(K) = Entry
        Next
    End Sub

    ''' <summary>
    ''' One selected node or link: T_Text edits its text (a node's name, a link's condition).
    ''' </summary>
    Private Sub FlowView_SelectionChanged(sender As Object, e As Norritia.WPF.Flow.SelectionChangedEventArgs) Handles FlowView.SelectionChanged
        Dim One As Boolean = FlowView.SelectedItems.Count = 1
        T_Text.IsEnabled = One
        T_Text.Text = If(One, FlowView.SelectedItems(0).Text, "")
    End Sub

    Private Sub T_Text_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles T_Text.TextChanged
        If T_Text.IsEnabled AndAlso FlowView.SelectedItems.Count = 1 Then FlowView.SelectedItems(0).Text = T_Text.Text
    End Sub

    ''' <summary>
    ''' Adds a copy of the selected node: its settings, under a new ID, beside it. Links are drawn
    ''' from a selected node's pins to another node.
    ''' </summary>
    Private Sub B_Copy_Click(sender As Object, e As RoutedEventArgs) Handles B_Copy.Click
        Dim N As Node = FlowView.SelectedItems.OfType(Of Node)().FirstOrDefault()
        If N Is Nothing OrElse Not EntryOf.ContainsKey(N) Then
            C1MessageBox.Show("请先选择要复制的节点！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim Entry As New WorkFlowEntry(EntryOf(N).ToString)
        Entry.SetValue(1, Guid.NewGuid().ToString)
        Dim C As New Node(N.Location.X + 30, N.Location.Y + 30, N.Size.Width, N.Size.Height, N.Text, FlowView)
        FlowView.AddNode(C)
        Entries.Add(Entry)
        EntryOf(C) = Entry
    End Sub

    Private Sub B_Del_Click(sender As Object, e As RoutedEventArgs) Handles B_Del.Click
        FlowView.Delete()
    End Sub

    ''' <summary>
    ''' Writes the diagram back into SYS_WORKFLOW.FW: the entries in their stored order, without
    ''' the deleted nodes and links, with the shown names, places, ends and conditions; a link drawn
    ''' here is added last, in the form of the first stored link.
    ''' </summary>
    Private Sub B_Save_Click(sender As Object, e As RoutedEventArgs) Handles B_Save.Click
        Dim Shown As New HashSet(Of Item)(FlowView.Items)
        Dim Kept As New List(Of WorkFlowEntry)
        For Each Entry In Entries
            Dim X As Item = EntryOf.FirstOrDefault(Function(P) P.Value Is Entry).Key
            If X Is Nothing Then
                Kept.Add(Entry)
            ElseIf Shown.Contains(X) Then
                Kept.Add(Entry)
            Else
                EntryOf.Remove(X)
            End If
        Next
        Dim LinkType As String = Entries.Where(Function(X) X.IsLink).Select(Function(X) X.Parts(0)).DefaultIfEmpty("Type=Link").First()
        For Each K In FlowView.Items.OfType(Of Link)().Where(Function(X) Not EntryOf.ContainsKey(X))
            EntryOf(K) = New WorkFlowEntry(LinkType & "▲Src=▲Dst=")
            Kept.Add(EntryOf(K))
        Next
        For Each X In FlowView.Items.Where(Function(Y) EntryOf.ContainsKey(Y))
            Dim Entry As WorkFlowEntry = EntryOf(X)
            If TypeOf X Is Node Then
                Dim N As Node = X
                Entry.SetValue(2, N.Text)
                Entry.SetNumber("Left", N.Location.X) : Entry.SetNumber("Top", N.Location.Y)
                Entry.SetNumber("Width", N.Size.Width) : Entry.SetNumber("Height", N.Size.Height)
            ElseIf TypeOf X Is Link Then
                Dim K As Link = X
                Entry.SetValue(1, EntryOf(K.Org).GetValue(1)) : Entry.SetValue(2, EntryOf(K.Dst).GetValue(1))
                Entry.Condition = If(K.Text, "")
            End If
        Next
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_WORKFLOW SET FW=@FW WHERE WFID=@WFID"
        CmdB.Parameters.AddWithValue("@FW", WorkFlowEntry.Compose(Kept))
        CmdB.Parameters.AddWithValue("@WFID", WFID)
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim CmdR As DbCommandExecuteResult = CmdB.Execute()
        If CmdR.ErrMsg = "" Then
            Entries = Kept
            C1MessageBox.Show(Application.Current.Resources("C_Add042"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Else
            C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub B_Close_Click(sender As Object, e As RoutedEventArgs) Handles B_Close.Click
        W.Close()
    End Sub
End Class
