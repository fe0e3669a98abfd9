Imports System.Windows
Imports System.Windows.Controls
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
    ''' <summary>
    ''' What a node's settings choose from: the template's fields, the templates a 传递 node
    ''' hands off to, the enabled users, the departments and what a step may edit
    ''' (WorkFlowEntry.EditFields).
    ''' </summary>
    Private TemplateFields, HandOffTemplates, EnabledUsers, Depts, EditableFields As System.Data.Wpf.Sqlite.DataTable
    ''' <summary>
    ''' The entries of the workflow text in their stored order, and the entry of each node and link
    ''' shown. Entries that are neither, or links whose ends are not found, are kept unshown.
    ''' </summary>
    Private Entries As New List(Of WorkFlowEntry)
    Private EntryOf As New Dictionary(Of Item, WorkFlowEntry)
    ''' <summary>
    ''' The node entry the settings panel shows; Loading while its settings are put into the panel.
    ''' </summary>
    Private Cur As WorkFlowEntry, Loading As Boolean

    ''' <summary>
    ''' A record's workflow version (TP 2, WFID) is edited in SYS_WORKFLOW. A template's workflow is
    ''' its WORKFLOW text, which new records run on (ReportView.LoadFlow); while that is empty, the
    ''' version WFID (its newest, if any) is shown.
    ''' </summary>
    Private Sub ChildWorkFlow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RemoveHandler Me.Loaded, AddressOf ChildWorkFlow_Loaded
        ClearCmdB()
        CmdB.CommandText = "SELECT FW FROM SYS_WORKFLOW WHERE WFID=@WFID;SELECT WORKFLOW FROM SYS_TEMPLATE WHERE RID=@RID;" &
            "SELECT FIELDNAME,TABLEALIAS || '.' || FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE RID=@RID ORDER BY TABLETYPE,TABLESEQ,SEQ;" &
            "SELECT RID,TEMPLATENAME FROM SYS_TEMPLATE ORDER BY TEMPLATENUMBER;SELECT UUID,USERNAME FROM SYS_USER WHERE ISENABLE='1' ORDER BY SEQ;" &
            "SELECT DID,DEPTNAME FROM SYS_DEPT ORDER BY DEPTNUMBER;" & WorkFlowEntry.EditFields
        CmdB.Parameters.AddWithValue("@WFID", WFID)
        CmdB.Parameters.AddWithValue("@RID", RID)
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CmdR As DbCommandExecuteResult = CmdB.Execute()
        If CmdR.ErrMsg <> "" Then
            C1MessageBox.Show(CmdR.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim Rs As DataTableCollection = CmdR.ReaderDataSet
        If TP = 2 AndAlso Rs(0).Rows.Count = 0 Then
            C1MessageBox.Show(Application.Current.Resources("C_Report091"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        TemplateFields = Rs(2) : HandOffTemplates = Rs(3) : EnabledUsers = Rs(4) : Depts = Rs(5) : EditableFields = Rs(6)
        For Each R As DataRow In HandOffTemplates.Rows
            CB_RID.Items.Add(New ComboBoxItem With {.Tag = Convert.ToString(R(0)), .Content = Convert.ToString(R(1))})
        Next
        Dim FW As String = If(Rs(0).Rows.Count > 0, Convert.ToString(Rs(0).Rows(0)(0)), "")
        If TP <> 2 AndAlso Rs(1).Rows.Count > 0 AndAlso Convert.ToString(Rs(1).Rows(0)(0)) <> "" Then FW = Convert.ToString(Rs(1).Rows(0)(0))
        Entries = WorkFlowEntry.Parse(FW)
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
    ''' One selected node or link: T_Text edits its text (a node's name, a link's condition), and
    ''' the panel a node's settings.
    ''' </summary>
    Private Sub FlowView_SelectionChanged(sender As Object, e As Norritia.WPF.Flow.SelectionChangedEventArgs) Handles FlowView.SelectionChanged
        Dim One As Boolean = FlowView.SelectedItems.Count = 1
        T_Text.IsEnabled = One
        T_Text.Text = If(One, FlowView.SelectedItems(0).Text, "")
        ShowNode(If(One, TryCast(FlowView.SelectedItems(0), Node), Nothing))
    End Sub

    ''' <summary>
    ''' Puts the settings of N's entry into the panel, after keeping those of the node shown before.
    ''' </summary>
    Private Sub ShowNode(ByVal N As Node)
        Dim E As WorkFlowEntry = If(N IsNot Nothing AndAlso EntryOf.ContainsKey(N), EntryOf(N), Nothing)
        If E Is Cur Then Exit Sub
        KeepNode()
        Cur = E
        P_Node.IsEnabled = E IsNot Nothing
        If E Is Nothing Then Exit Sub
        Loading = True
        Pick(CB_NT, E.GetSetting(0)) : Pick(CB_HT, E.GetSetting(10)) : Pick(CB_EM, Right(E.GetSetting(13), 2))
        ShowWho(E.GetSetting(12))
        ShowKind()
        Fill(LB_EF, EditableFields, E.GetSetting(2), "全部")
        Pick(CB_RID, E.GetSetting(2))
        T_NNF.Text = E.GetSetting(1)
        Fill(LB_DP, TemplateFields, E.GetSetting(6))
        C_Undo.IsChecked = Flag(E.GetSetting(7)) : C_Back.IsChecked = Flag(E.GetSetting(8)) : C_Redo.IsChecked = Flag(E.GetSetting(9))
        C_Mail.IsChecked = Flag(E.GetSetting(15)) : C_SMS.IsChecked = Flag(E.GetSetting(17)) : C_JK.IsChecked = Flag(E.GetSetting(18))
        T_VD.Text = E.GetSetting(16)
        Loading = False
    End Sub

    ''' <summary>
    ''' Writes the panel into the shown node's settings, as the flow code reads them: users as
    ''' "id,id", departments as "'id','id'" (an SQL list), fields by FIELDNAME (with 全部, only the
    ''' detail rows' entries beside it); a setting left unchosen keeps its value.
    ''' </summary>
    Private Sub KeepNode()
        If Cur Is Nothing Then Exit Sub
        Dim Kind As String = Choice(CB_HT, Cur.GetSetting(10)), EF As String = Ticked(LB_EF, "")
        If InStr("," & EF & ",", ",全部,") > 0 Then EF = Join(Split(EF, ",").Where(Function(X) Not TemplateFields.Rows.Any(Function(R) Convert.ToString(R(0)) = X)).ToArray(), ",")
        Cur.SetSetting(0, Choice(CB_NT, Cur.GetSetting(0)))
        Cur.SetSetting(1, Clean(T_NNF.Text).Replace("=", ""))
        Cur.SetSetting(2, If(Cur.GetSetting(0) = "传递", Choice(CB_RID, Cur.GetSetting(2)), EF))
        Cur.SetSetting(6, Ticked(LB_DP, ""))
        Cur.SetSetting(7, CStr(C_Undo.IsChecked = True)) : Cur.SetSetting(8, CStr(C_Back.IsChecked = True)) : Cur.SetSetting(9, CStr(C_Redo.IsChecked = True))
        Cur.SetSetting(10, Kind)
        Cur.SetSetting(12, Ticked(LB_HV, If(Kind = "部门", "'", "")))
        Cur.SetSetting(13, Choice(CB_EM, Cur.GetSetting(13)))
        Cur.SetSetting(15, CStr(C_Mail.IsChecked = True)) : Cur.SetSetting(17, CStr(C_SMS.IsChecked = True)) : Cur.SetSetting(18, CStr(C_JK.IsChecked = True))
        Cur.SetSetting(16, CInt(Val(T_VD.Text)).ToString)
    End Sub

    ''' <summary>
    ''' The handler's choices for its kind: users, departments or fields to tick; 上步, 起始 and 指定
    ''' take none. Value is what is chosen.
    ''' </summary>
    Private Sub ShowWho(ByVal Value As String)
        Dim Kind As String = Choice(CB_HT, ""), Rows As DataTable = Nothing
        Select Case Kind
            Case "人员" : Rows = EnabledUsers
            Case "部门" : Rows = Depts
            Case "字段" : Rows = TemplateFields
        End Select
        Fill(LB_HV, Rows, Value)
        LB_HV.Visibility = If(Rows Is Nothing, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' A 传递 node chooses the template it hands off to where another node chooses its fields.
    ''' </summary>
    Private Sub ShowKind()
        Dim Pass As Boolean = Choice(CB_NT, "") = "传递"
        P_Pass.Visibility = If(Pass, Visibility.Visible, Visibility.Collapsed)
        P_Edit.Visibility = If(Pass, Visibility.Collapsed, Visibility.Visible)
    End Sub

    Private Sub CB_HT_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles CB_HT.SelectionChanged
        If Not Loading Then ShowWho("")
    End Sub

    Private Sub CB_NT_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles CB_NT.SelectionChanged
        If Not Loading Then ShowKind()
    End Sub

    ''' <summary>
    ''' List's items: a box for each row of Rows (its id in column 0, its name in column 1), after
    ''' one for First when given; those whose id is in the comma list Chosen are ticked.
    ''' </summary>
    Private Shared Sub Fill(ByVal List As ListBox, ByVal Rows As DataTable, ByVal Chosen As String, Optional ByVal First As String = Nothing)
        Dim Ids As New HashSet(Of String)(Split(Replace(Chosen, "'", ""), ","))
        List.Items.Clear()
        If First IsNot Nothing Then List.Items.Add(New CheckBox With {.Tag = First, .Content = First, .IsChecked = Ids.Contains(First)})
        If Rows Is Nothing Then Exit Sub
        For Each R As DataRow In Rows.Rows
            List.Items.Add(New CheckBox With {.Tag = Convert.ToString(R(0)), .Content = Convert.ToString(R(1)), .IsChecked = Ids.Contains(Convert.ToString(R(0)))})
        Next
    End Sub

    ''' <summary>
    ''' The ids of List's ticked boxes, each in Quote, joined by commas.
    ''' </summary>
    Private Shared Function Ticked(ByVal List As ListBox, ByVal Quote As String) As String
        Return Join(List.Items.OfType(Of CheckBox)().Where(Function(C) C.IsChecked = True).Select(Function(C) Quote & C.Tag.ToString & Quote).ToArray(), ",")
    End Function

    ''' <summary>
    ''' The chosen item's id (its Tag, else its text); Old when nothing is chosen.
    ''' </summary>
    Private Shared Function Choice(ByVal Box As ComboBox, ByVal Old As String) As String
        Dim I As ComboBoxItem = TryCast(Box.SelectedItem, ComboBoxItem)
        Return If(I Is Nothing, Old, CStr(If(I.Tag, I.Content)))
    End Function

    Private Shared Sub Pick(ByVal Box As ComboBox, ByVal Value As String)
        Box.SelectedItem = Box.Items.OfType(Of ComboBoxItem)().FirstOrDefault(Function(I) CStr(If(I.Tag, I.Content)) = Value)
    End Sub

    Private Shared Function Flag(ByVal Value As String) As Boolean
        Dim B As Boolean
        Return If(Boolean.TryParse(Value, B), B, Val(Value) <> 0)
    End Function

    ''' <summary>
    ''' Text without the separators of the workflow text ("|", "▲", "△").
    ''' </summary>
    Private Shared Function Clean(ByVal Text As String) As String
        Return If(Text, "").Replace("|", "").Replace("▲", "").Replace("△", "")
    End Function

    ''' <summary>
    ''' Adds a node with a new node's settings under a new ID, the first one as the start step, in
    ''' the next place of the rows of five.
    ''' </summary>
    Private Sub B_Add_Click(sender As Object, e As RoutedEventArgs) Handles B_Add.Click
        Dim I As Integer = FlowView.Items.OfType(Of Node)().Count()
        Dim Entry As WorkFlowEntry = WorkFlowEntry.NewNode(Guid.NewGuid().ToString, "节点" & (I + 1))
        If I = 0 Then Entry.SetSetting(0, "起始")
        Dim N As New Node(40 + (I Mod 5) * 170, 40 + (I \ 5) * 110, 120, 40, Entry.GetValue(2), FlowView)
        FlowView.AddNode(N)
        Entries.Add(Entry)
        EntryOf(N) = Entry
    End Sub

    Private Sub T_Text_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles T_Text.TextChanged
        If T_Text.IsEnabled AndAlso FlowView.SelectedItems.Count = 1 Then FlowView.SelectedItems(0).Text = T_Text.Text
    End Sub

    ''' <summary>
    ''' Adds a copy of the selected node: its settings, under a new ID, beside it. Links are drawn
    ''' from a selected node's pins to another node.
    ''' </summary>
    Private Sub B_Copy_Click(sender As Object, e As RoutedEventArgs) Handles B_Copy.Click
        KeepNode()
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
    ''' Writes the diagram back where it was read (a template's WORKFLOW, with ISFLOW on while it
    ''' has nodes, and its SYS_WORKFLOW version as a new record or a 传递 step takes it; a record's
    ''' version in SYS_WORKFLOW.FW): the entries in their stored order,
    ''' without the deleted nodes and links, with the shown names, places, ends, conditions and
    ''' settings; a link drawn here is added last, in the form of the first stored link. The nodes
    ''' need one start step.
    ''' </summary>
    Private Sub B_Save_Click(sender As Object, e As RoutedEventArgs) Handles B_Save.Click
        KeepNode()
        Dim Nodes = FlowView.Items.OfType(Of Node)().Where(Function(X) EntryOf.ContainsKey(X))
        If Nodes.Any() AndAlso Nodes.Count(Function(X) EntryOf(X).GetSetting(0) = "起始") <> 1 Then
            C1MessageBox.Show("工作流须有且只有一个起始节点！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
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
                Entry.SetValue(2, Clean(N.Text).Replace("=", ""))
                Entry.SetNumber("Left", N.Location.X) : Entry.SetNumber("Top", N.Location.Y)
                Entry.SetNumber("Width", N.Size.Width) : Entry.SetNumber("Height", N.Size.Height)
            ElseIf TypeOf X Is Link Then
                Dim K As Link = X
                Entry.SetValue(1, EntryOf(K.Org).GetValue(1)) : Entry.SetValue(2, EntryOf(K.Dst).GetValue(1))
                Entry.Condition = Clean(K.Text)
            End If
        Next
        ClearCmdB()
        CmdB.Parameters.AddWithValue("@FW", WorkFlowEntry.Compose(Kept))
        If TP = 2 Then
            CmdB.CommandText = "UPDATE SYS_WORKFLOW SET FW=@FW WHERE WFID=@WFID"
            CmdB.Parameters.AddWithValue("@WFID", WFID)
        Else
            CmdB.CommandText = "UPDATE SYS_TEMPLATE SET WORKFLOW=@FW,ISFLOW=@ISFLOW WHERE RID=@RID"
            CmdB.Parameters.AddWithValue("@ISFLOW", If(Kept.Any(Function(X) X.IsNode), 1, 0))
            CmdB.Parameters.AddWithValue("@RID", RID)
        End If
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Entries = Kept
        Dim CmdR As DbCommandExecuteResult = CmdB.Execute()
        Dim Err As String = If(CmdR.ErrMsg = "" AndAlso TP <> 2, WorkFlowEntry.Version(RID, WorkFlowEntry.Compose(Kept), ""), CmdR.ErrMsg)
        If Err = "" Then
            C1MessageBox.Show(Application.Current.Resources("C_Add042"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
        Else
            C1MessageBox.Show(Err, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub B_Close_Click(sender As Object, e As RoutedEventArgs) Handles B_Close.Click
        W.Close()
    End Sub
End Class
