' Handles the Report page's edit, view and delete buttons for the grid row selected under the
' template node chosen in the tree. Edit and view both end in OpenRecord, which either navigates
' to ReportView in place or hosts it in a C1Window, as the node's tag decides. Edit first checks
' the user's edit scope, the record's workflow start step, its lock columns and the template's
' formula conditions (EditVerify). Delete runs the same formula check and then asks for a random
' code in a prompt. All queries share the command CmdB, cleared before each use, and
' PT_OKButton_Click loads five template tables into Ds before handing the rows to DelData.
Imports System.Data.Common
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports C1.WPF.TileView

Partial Public Class Report
    Inherits Page

    ''' <summary>
    ''' Each check exits with a warning at the first failure, so the record opens only after every
    ''' one passes; the tree and grid selection checks come before RID and ID are read from them.
    ''' </summary>
    Private Sub B_Edit_Click(sender As Object, e As RoutedEventArgs)
        Dim DV As SCDataView = GridQY.Children(0)
        Dim STree As SCTreeView = GridGT.Children(0)
        Dim TreeGroup As C1TreeView = STree.TreeGroup
        Dim RID, ID, FDID As String
        ' The grid's own edit button state serves as the edit permission.
        If DV.B_Edit.IsEnabled = False Then
            C1MessageBox.Show(Application.Current.Resources("C_Report034"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If TreeGroup.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report035"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' A node of type "G" is refused; only other node types have their records edited here.
        If GetTreeType(TreeGroup) = "G" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report036"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If DV.DataView.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report037"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' A selected item that is a plain String is not a row and has no ID field, so it counts as
        ' no selection.
        If DV.DataView.SelectedItem.GetType().ToString() = "System.String" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report037"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        RID = GetTreeID(TreeGroup)
        ID = DV.DataView.SelectedItem.item("ID").ToString()
        FDID = ""
        Dim V_LOCK As String = ""
        Dim V_WF As String = ""
        ' EditPur sets the edit scope. With 1, CDID must equal UserDeptID. With 2, CDID must be
        ' found in LowerDeptID by InStr, and one fixed UserDeptID is exempt. With 3, CUID must
        ' equal UUID. Any other value adds no restriction here.
        If EditPur = 1 And DV.DataView.SelectedItem.item("CDID") <> UserDeptID Then
            C1MessageBox.Show(Application.Current.Resources("C_Report039"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If EditPur = 2 And InStr(LowerDeptID, DV.DataView.SelectedItem.item("CDID")) = 0 And UserDeptID <> "91c8f637-37a4-4117-992a-d5c425418cd8" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report039"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If EditPur = 3 And DV.DataView.SelectedItem.item("CUID") <> UUID Then
            C1MessageBox.Show(Application.Current.Resources("C_Report039"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' A record with a workflow ID is edited only through its start step. VerID 1, 2 or 4
        ' refuse outright. Otherwise the step row with NT=1 and PID '起始' for this template and
        ' record supplies FDID, which OpenRecord passes on to ReportView.
        If DV.DataView.SelectedItem.item("WFID") IsNot Nothing AndAlso DV.DataView.SelectedItem.item("WFID") <> "" Then
            If VerID = 1 OrElse VerID = 2 OrElse VerID = 4 Then
                C1MessageBox.Show(Application.Current.Resources("C_Report041"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            ClearCmdB()
            ' Quotes are doubled so an ID with an apostrophe stays inside the literal, e.g. O'Neil
            ' becomes 'O''Neil'.
            CmdB.CommandText = "SELECT ID FROM SYS_FLOWDETAIL WHERE RID='" + Replace(RID, "'", "''") + "' AND RRID='" + Replace(ID, "'", "''") + "' AND NT=1 AND PID='起始'"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim ResultB As DbCommandExecuteResult = CmdB.Execute()
            ' When the query reports an error, the error is shown and editing stops.
            If ResultB.ErrMsg <> "" Then
                C1MessageBox.Show(ResultB.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            Else
                If ResultB.ReaderResult.Rows.Count = 0 Then
                    C1MessageBox.Show(Application.Current.Resources("C_Report041"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
                FDID = ResultB.ReaderResult.Rows(0)("ID")
            End If
        End If
        ' Each lock column found in the grid is checked against the stored value that GetLock
        ' reads, not the grid's. A LockMsg set for the page replaces the default C_Report043
        ' warning.
        If DV.DataView.Columns.Contains("[锁]") Or DV.DataView.Columns.Contains("[LOCK]") Then
            If DV.DataView.Columns.Contains("[锁]") Then
                V_LOCK = GetLock("'" + Replace(ID, "'", "''") + "'", 0, Nothing)
                If V_LOCK <> "" Then
                    If V_LOCK = "锁定" Then
                        If LockMsg = "" Then
                            C1MessageBox.Show(Application.Current.Resources("C_Report043"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            Exit Sub
                        Else
                            C1MessageBox.Show(LockMsg, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                    End If
                End If
            End If
            If DV.DataView.Columns.Contains("[LOCK]") Then
                ' Mode 1 reads the LOCK column, whose locked value is the text "True".
                V_LOCK = GetLock("'" + Replace(ID, "'", "''") + "'", 1, Nothing)
                If V_LOCK <> "" Then
                    If V_LOCK = "True" Then
                        If LockMsg = "" Then
                            C1MessageBox.Show(Application.Current.Resources("C_Report043"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            Exit Sub
                        Else
                            C1MessageBox.Show(LockMsg, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If
        Dim Verify() As String
        Dim VTitle As String = ""
        ' EditVerify gets the same one-item quoted list, e.g. ID abc becomes 'abc'.
        Verify = EditVerify(RID, "'" + Replace(ID, "'", "''") + "'")
        If Verify(1) <> "" Then
            If Verify(1) = "E" Then
                C1MessageBox.Show(Application.Current.Resources("C_Report144") & vbCrLf & Verify(0), MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            ElseIf Verify(1) = "N" Then
                C1MessageBox.Show(Verify(0) & Application.Current.Resources("C_Report143"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            ElseIf Verify(1) = "Y" Then
                VTitle = Application.Current.Resources("C_Report145")
                ' On "Y" the record opens only if the user answers Yes in the callback; the
                ' question is the formula's VM followed by C_Report145.
                C1MessageBox.Show(Verify(0) + VTitle, MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(s As MessageBoxResult)
                                                                                                                      If s = System.Windows.MessageBoxResult.Yes Then
                                                                                                                          OpenRecord(TreeGroup, RID, ID, FDID)
                                                                                                                      End If
                                                                                                                  End Sub)
            End If
        Else
            ' An empty outcome means every formula condition held.
            OpenRecord(TreeGroup, RID, ID, FDID)
        End If
    End Sub

    ''' <summary>
    ''' The tree node's header is a StackPanel whose second child TextBlock carries a
    ''' comma-separated Tag. Fields 0 and 1 give the window width and height, and field 4 chooses
    ''' between inline navigation and a window. TP defaults to "2" for edit; view passes "3".
    ''' </summary>
    Private Sub OpenRecord(TreeGroup As C1TreeView, RID As String, ID As String, FDID As String, Optional TP As String = "2")
        Dim B_Tag() As String
        Dim T As New StackPanel
        Dim B_Text As New TextBlock
        B_Text = CType(CType(TreeGroup.SelectedItem, C1HierarchicalPresenter).Header, StackPanel).Children(1)
        B_Tag = Split(B_Text.Tag.ToString(), ",")
        ' When field 4 compares equal to False, the page navigates in place and passes JM=0, FH=R
        ' and the page's MGID as GID in the query string. Otherwise ReportView is built directly
        ' and shown in a window.
        If B_Tag(4) = CBool("False") Then
            NavigationService.Navigate(New System.Uri("/Report/ReportView.xaml?RID=" + RID + "&TYPE=" + TP + "&ID=" + ID + "&JM=0&FH=R&FDID=" + FDID + "&GID=" + MGID, System.UriKind.Relative))
        Else
            Dim MTB As New C1Window
            Dim Page As New ReportView
            MTB.Style = Application.Current.Resources("C1WindowStyle")
            Page.TYPE = TP
            Page.ID = ID
            Page.RID = RID
            Page.FDID = FDID
            ' Hosted in a window, the page's own close button is hidden, JM is "1" and W holds the
            ' window.
            Page.B_Close.Visibility = Visibility.Collapsed
            Page.JM = "1"
            Page.W = MTB
            MTB.Content = Page
            MTB.CenterOnScreen()
            MTB.Width = B_Tag(0)
            MTB.Height = B_Tag(1)
            MTB.ShowMaximizeButton = False
            ' Resizing follows the maximize flag, which is off, so the window keeps the size taken
            ' from the tag.
            MTB.IsResizable = MTB.ShowMaximizeButton
            ' The title joins the view (C_Report060) or edit (C_Report044) resource with the
            ' node's text.
            MTB.Header = Application.Current.Resources(If(TP = "3", "C_Report060", "C_Report044")) & "-" & B_Text.Text.ToString
            AddHandler MTB.WindowStateChanged, AddressOf WindowStateChanged
            AddHandler MTB.Closed, AddressOf MTBClosed
            MTB.Show()
        End If
    End Sub

    ''' <summary>
    ''' Deletion takes two steps. This handler checks the selection and the formulas and shows the
    ''' code prompt, and PT_OKButton_Click does the delete, reading the selection again.
    ''' </summary>
    Private Sub B_Del_Click(sender As Object, e As RoutedEventArgs)
        Dim DV As SCDataView = GridQY.Children(0)
        Dim STree As SCTreeView = GridGT.Children(0)
        Dim TreeGroup As C1TreeView = STree.TreeGroup
        Dim RID, FL, FR, FT As String
        RID = GetTreeID(TreeGroup)
        If TreeGroup.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report045"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If DV.B_Del.IsEnabled = False Then
            C1MessageBox.Show(Application.Current.Resources("C_Report046"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If DV.DataView.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report047"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If DV.DataView.SelectedItem.GetType().ToString() = "System.String" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report047"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The group test here reads the last character of the node Tag rather than calling
        ' GetTreeType.
        If Right(TreeGroup.SelectedItem.Tag, 1) = "G" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report048"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' FL starts with the item 'A' so each ID can be appended with a leading comma; rows x and
        ' y give 'A','x','y'.
        FL = "'A'"
        Dim SL As Integer
        Dim SelectRow() As Object
        SelectRow = DV.DataView.SelectedItems
        SL = SelectRow.Count
        For i As Int32 = 1 To SL
            FL += ",'" + Replace(SelectRow(i - 1).Item("ID").ToString(), "'", "''") + "'"
        Next
        Dim Verify() As String
        Verify = EditVerify(RID, FL)
        ' Only "E" and "N" stop the delete; a "Y" outcome goes on to the prompt without a
        ' question.
        If Verify(1) <> "" Then
            If Verify(1) = "E" Then
                C1MessageBox.Show(Application.Current.Resources("C_Report144") & vbCrLf & Verify(0), MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            ElseIf Verify(1) = "N" Then
                C1MessageBox.Show(Verify(0) & Application.Current.Resources("C_Report143"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If
        Dim RD As New Random
        ' FR holds the random integer as text, and its first four characters are the code shown
        ' after C_Report106; e.g. 1804289383 shows 1804. A number shorter than four digits is
        ' shown whole.
        FR = RD.Next()
        FT = Application.Current.Resources("C_Report049")
        Dim RT As String = Application.Current.Resources("C_Report106")
        Dim MTB As New C1Window
        Dim PT As New Prompt
        MTB.Style = Application.Current.Resources("C1WindowStyle")
        MTB.Header = MsgT1
        PT.W = MTB
        PT.Type = 1
        PT.BT = FT + Environment.NewLine + RT + Left(FR, 4)
        PT.NR = ""
        MTB.Content = PT
        MTB.ShowMaximizeButton = False
        MTB.ShowMinimizeButton = False
        MTB.IsResizable = False
        MTB.CenterOnScreen()
        ' The OK button leads to PT_OKButton_Click, and ShowModal keeps the prompt in front until
        ' it closes.
        AddHandler PT.OKButton.Click, AddressOf PT_OKButton_Click
        MTB.ShowModal()
    End Sub

    '查看数据
    ' The record opens read-only (ReportView TYPE 3), inline or in a window as B_Edit opens it.
    Private Sub B_View_Click(sender As Object, e As RoutedEventArgs)
        Dim DV As SCDataView = GridQY.Children(0)
        Dim TreeGroup As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If DV.B_View.IsEnabled = False Then
            C1MessageBox.Show("您没有查看数据的权限！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If TreeGroup.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report035"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If GetTreeType(TreeGroup) = "G" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report036"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If DV.DataView.SelectedItem Is Nothing OrElse DV.DataView.SelectedItem.GetType().ToString() = "System.String" Then
            C1MessageBox.Show("请先选择要查看的数据！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Passing an empty FDID and TP "3" opens the record without the edit-scope, workflow, lock
        ' and formula checks that B_Edit makes.
        OpenRecord(TreeGroup, GetTreeID(TreeGroup), DV.DataView.SelectedItem.item("ID").ToString(), "", "3")
    End Sub

    ''' <summary>
    ''' The checks a template's formulas make before its records are edited or deleted: each enabled
    ''' formula run on edit or delete with a condition (VC) tests it against the records IDList (a quoted
    ''' list such as 'A','x', put for 本报表.[ID] and #当前记录ID). Returns {text, outcome}: outcome ""
    ''' when every condition holds, "E" with the error, or for the first condition that fails its
    ''' message (VM) with "Y" (the user may go on: VN) or "N".
    ''' </summary>
    Private Function EditVerify(ByVal RID As String, ByVal IDList As String) As String()
        ' RID is bound as a parameter. Formulas run in SEQ order, and the first failing condition
        ' ends the loop.
        ClearCmdB()
        CmdB.CommandText = "SELECT FORMULANAME,VC,VM,VN FROM SYS_FORMULA WHERE RID=@RID AND ISENABLE='1' AND VC<>'' AND (EXECEDIT='1' OR EXECDEL='1') ORDER BY SEQ"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim CR As DbCommandExecuteResult = CmdB.Execute()
        If CR.ErrMsg <> "" Then Return New String() {CR.ErrMsg, "E"}
        For Each F As DataRow In CR.ReaderResult.Rows
            ' Both placeholders become IDList, so a VC of ID IN (本报表.[ID]) with the list 'A','x'
            ' becomes ID IN ('A','x').
            Dim VC As String = GetVar(Replace(F("VC").ToString, "本报表.[ID]", IDList), "#当前记录ID", IDList, "")
            VC = GetVar(VC, "", "", "")
            ' SQLVerify in mode 11 screens the condition; a True result returns C_Dict028 as an
            ' error without running the query.
            If SQLVerify(11, VC) Then Return New String() {CStr(Application.Current.Resources("C_Dict028")), "E"}
            ClearCmdB()
            ' The condition holds when this query returns at least one row; zero rows counts as a
            ' failure.
            CmdB.CommandText = "SELECT F_0 FROM T_0 WHERE " + VC
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim VR As DbCommandExecuteResult = CmdB.Execute()
            If VR.ErrMsg <> "" Then Return New String() {CStr(F("FORMULANAME")) & ":" & VR.ErrMsg, "E"}
            ' VN True lets the caller ask the user to continue ("Y"), otherwise the answer is "N".
            If VR.ReaderResult.Rows.Count = 0 Then Return New String() {F("VM").ToString, If(F("VN") = True, "Y", "N")}
        Next
        Return New String() {"", ""}
    End Function

    ''' <summary>
    ''' 锁状态
    ''' The stored value of the list's lock column (LockSQL of MainTable) for the records ID, a
    ''' quoted list. Mode 0 is the 锁 column (locked when "锁定"), mode 1 the LOCK column ("True").
    ''' Without a grid it returns the first record's value ("" when none or on error); with the grid
    ''' DV its selected rows get the stored values, so the checks on them see the current state,
    ''' and it returns ID ("" on error).
    ''' </summary>
    Private Function GetLock(ByVal ID As String, ByVal Mode As Integer, ByVal DV As C1DataGrid) As String
        ' Without a lock column or main table nothing is read, and the result equals the no-lock
        ' case for each caller.
        If LockSQL = "" Or MainTable = "" Then Return If(DV Is Nothing, "", ID)
        ClearCmdB()
        ' ID goes into IN unchanged, so callers pass it already quoted. ID is column 0, which
        ' leaves the LockSQL value at column 1.
        CmdB.CommandText = "SELECT ID," & LockSQL & " FROM " & MainTable & " WHERE ID IN (" & ID & ")"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim CR As DbCommandExecuteResult = CmdB.Execute()
        ' The error is shown with code E3013, and the "" returned equals the no-lock value that
        ' the edit checks let through.
        If CR.ErrMsg <> "" Then
            C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3013", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return ""
        End If
        If DV Is Nothing Then
            If CR.ReaderResult.Rows.Count = 0 Then Return ""
            Return CR.ReaderResult.Rows(0)(1) & ""
        End If
        For Each Item As Object In DV.SelectedItems
            For Each R As DataRow In CR.ReaderResult.Rows
                ' Rows are matched by ID text, and the value is written into the 锁 or LOCK field
                ' as Mode chooses.
                If R("ID").ToString = Item("ID").ToString Then Item(If(Mode = 0, "锁", "LOCK")) = R(1) & ""
            Next
        Next
        Return ID
    End Function

    ''' <summary>
    ''' A delete prompt's check, for its OK button Sender: True, with the prompt closed, once the code
    ''' shown (after C_Report106) is typed.
    ''' </summary>
    Private Function PromptCodeTyped(ByVal Sender As Object) As Boolean
        ' The OK button sits inside the Prompt, whose fields say which code was asked for.
        Dim P As FrameworkElement = Sender
        ' The loop climbs parents from the button until it reaches the Prompt that holds it.
        Do Until TypeOf P Is Prompt
            P = P.Parent
        Loop
        Dim PT As Prompt = P
        ' With BT ending in the C_Report106 text followed by 1804, typing 1804 is accepted, and an
        ' empty box is refused.
        If PT.T_NR.Text = "" OrElse Not PT.BT.EndsWith(Application.Current.Resources("C_Report106") & PT.T_NR.Text) Then Return False
        ' The prompt closes only on success, so a wrong code leaves it open for another try.
        PT.W.Close()
        Return True
    End Function

    ''' <summary>
    ''' The delete prompt's OK: once the code shown is typed, the selected records are deleted
    ''' (DelData) with what it reads of the template: its tables, fields, delete formulas, auto-number
    ''' formulas and workflow steps (the latest step first).
    ''' </summary>
    Private Sub PT_OKButton_Click(sender As Object, e As RoutedEventArgs)
        ' A wrong or empty code returns at once, and nothing is deleted.
        If Not PromptCodeTyped(sender) Then Exit Sub
        Dim DV As SCDataView = GridQY.Children(0)
        Dim TreeGroup As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        Dim RID As String = GetTreeID(TreeGroup)
        ' FL is built again from the current selection in the same way as in B_Del_Click.
        Dim FL As String = "'A'"
        For Each Item As Object In DV.DataView.SelectedItems
            FL += ",'" + Replace(Item("ID").ToString(), "'", "''") + "'"
        Next
        ClearCmdB()
        ' One batch of five SELECTs, all bound to @RID, returns its result sets in statement
        ' order.
        CmdB.CommandText = "SELECT TABLENAME FROM SYS_TABLE WHERE RID=@RID ORDER BY TABLETYPE DESC;" &
            "SELECT RID,TABLENAME,FIELDNAME,FIELDNAME AS NICKNAME,DATATYPEID FROM SYS_VIEW_TABLEFIELD WHERE RID=@RID;" &
            "SELECT * FROM SYS_FORMULA WHERE RID=@RID AND ISENABLE='1' AND EXECDEL='1' ORDER BY SEQ;" &
            "SELECT * FROM SYS_FORMULA WHERE RID=@RID AND ISENABLE='1' AND (FORMULACONTENT LIKE '%xAN%' OR FORMULACONTENT LIKE '%xAL%') ORDER BY SEQ;" &
            "SELECT RRID,NT FROM SYS_FLOWDETAIL WHERE RID=@RID ORDER BY SDATE DESC"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim CR As DbCommandExecuteResult = CmdB.Execute()
        If CR.ErrMsg <> "" Then
            C1MessageBox.Show(CR.ErrMsg, MsgT3 & "E3014", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The names follow the statement order, since each ReaderDataSet(I) is renamed by
        ' position; the field query repeats FIELDNAME as NICKNAME.
        Dim TN() As String = {"SYS_TABLE", "SYS_TABLEFIELD", "SYS_FORMULA", "SYS_FORMULA_AUTO", "SYS_FLOWDETAIL"}
        For I As Integer = 0 To TN.Length - 1
            ' A table already in Ds with the same name is removed first, since a DataSet cannot
            ' hold two tables of one name.
            If Ds.Tables.IndexOf(TN(I)) <> -1 Then Ds.Tables.Remove(TN(I))
            CR.ReaderDataSet(I).TableName = TN(I)
            Ds.Tables.Add(CR.ReaderDataSet(I))
        Next
        ' DelData gets the template ID, the quoted ID list, the row count, the node's text and the
        ' selected rows.
        DelData(RID, FL, DV.DataView.SelectedItems.Count, CType(CType(TreeGroup.SelectedItem.Header, StackPanel).Children(1), TextBlock).Text, DV.DataView.SelectedItems)
    End Sub

End Class
