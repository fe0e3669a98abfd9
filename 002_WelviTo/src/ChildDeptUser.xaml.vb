' Builds a checkable tree of departments and their enabled users, so users can be ticked and their
' UUIDs written back into T_Warrant before window W closes. On load, the users and all departments
' are read through CmdB into DU and DD. The tree is rooted at the department row whose DID matches
' a fixed value. RecursionDept then walks DD by PID to nest sub-departments, while LoadUser hangs
' each department's users under it as CheckBox headers. T_Warrant and W must be set by the caller
' before the control loads, because LoadUser reads T_Warrant.Text to pre-tick users and the OK
' button uses both.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF, System.Data.Wpf.Sqlite, System.Linq


Partial Public Class ChildDeptUser
    Inherits System.Windows.Controls.UserControl
    Public W As C1.WPF.C1Window, T_Warrant As C1TextBoxBase
    ''' <summary>
    ''' DD holds every SYS_DEPT row and DU the enabled SYS_USER rows in SEQ order; both are filled
    ''' once in the Loaded handler and only read afterwards by the tree builders.
    ''' </summary>
    Private DD As DataTable, DU As DataTable
    Private Sub ChildDeptUser_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        PBLoad.IsIndeterminate = True
        ClearCmdB()
        CmdB.CommandText = "SELECT UUID,USERNAME,DID FROM SYS_USER WHERE ISENABLE='1' ORDER BY SEQ"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        ' If this query fails, DU stays Nothing and LoadUser adds no users, so the tree shows
        ' departments only.
        Dim tdR As DbCommandExecuteResult = CmdB.Execute
        If tdR.ErrMsg = "" Then
            DU = tdR.ReaderResult
        Else
            C1MessageBox.Show(tdR.ErrMsg, KBModule.MsgT3 & "E4011", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
        tdR.ReaderResult = Nothing : tdR = Nothing

        ClearCmdB()
        CmdB.CommandText = "SELECT * FROM SYS_DEPT ORDER BY DEPTNUMBER"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim tdR1 As DbCommandExecuteResult = CmdB.Execute
        If tdR1.ErrMsg = "" Then
            DD = tdR1.ReaderResult
            tdR1.ReaderResult = Nothing : tdR1 = Nothing
            If DD.Rows.Count > 0 Then
                ' Only the first row carrying the fixed root DID becomes the single top-level
                ' item; if no row matches, the tree stays empty.
                For i As Integer = 1 To DD.Rows.Count
                    If DD.Rows(i - 1).Item("DID").ToString = "91c8f637-37a4-4117-992a-d5c425418cd8" Then
                        Dim Tt As New C1.WPF.C1TreeViewItem
                        Tt.Header = DD.Rows(i - 1).Item("DEPTNAME").ToString
                        Tt.Tag = DD.Rows(i - 1).Item("DID").ToString
                        Tt.IsExpanded = True
                        Tt.IsSelected = True
                        Tt.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                        TV.Items.Add(Tt)
                        ' Users are added before sub-departments, so under each department its
                        ' users are listed first.
                        LoadUser(Tt, "91c8f637-37a4-4117-992a-d5c425418cd8")
                        RecursionDept("91c8f637-37a4-4117-992a-d5c425418cd8", Tt)
                        Exit For
                    End If
                Next i
            End If
        Else
            C1.WPF.C1MessageBox.Show(tdR1.ErrMsg, KBModule.MsgT3 & "E4010", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If

        GC.Collect()
        PBLoad.IsIndeterminate = False
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        ' The result is the user's UUID followed by ",UUID" for each ticked user, in tree order. For example,
        ' two ticked users a and b give "UUID,a,b".
        T_Warrant.Text = UUID
        ' Only top-level items with children are walked; CheckUserID appends ticked users
        ' depth-first, matching the order the tree shows them.
        For Each Tt As C1.WPF.C1TreeViewItem In TV.Items
            If Tt.HasItems Then
                CheckUserID(Tt)
            End If
        Next
        W.Close()
    End Sub
    Private Sub RecursionDept(ByVal DID As String, ByVal Tt As C1.WPF.C1TreeViewItem)
        Dim Td As C1.WPF.C1TreeViewItem
        For i As Integer = 1 To DD.Rows.Count
            ' Each row whose PID equals the given DID becomes a child, and the walk continues with
            ' that child's DID, so siblings keep DD's DEPTNUMBER order.
            If DD.Rows(i - 1).Item("PID") = DID Then
                Td = New C1.WPF.C1TreeViewItem
                Td.Header = DD.Rows(i - 1).Item("DEPTNAME").ToString
                Td.Tag = DD.Rows(i - 1).Item("DID").ToString
                Tt.Items.Add(Td)
                LoadUser(Td, DD.Rows(i - 1).Item("DID").ToString)
                RecursionDept(DD.Rows(i - 1).Item("DID").ToString, Td)

            End If
        Next
    End Sub
    Private Sub LoadUser(ByVal Tt As C1.WPF.C1TreeViewItem, ByVal DID As String)
        If DU Is Nothing Then Exit Sub
        ' Lists holds the DU rows for this department, in DU's SEQ order.
        Dim Lists = From Row In DU.Rows Where Row("DID") = DID
        For i As Integer = 1 To Lists.Count
            Dim Tr As New C1.WPF.C1TreeViewItem
            Dim Rb As New CheckBox
            Rb.Content = Lists(i - 1).Item("USERNAME").ToString
            ' A user is ticked when its UUID occurs anywhere in T_Warrant.Text, compared without
            ' case, so reopening with an earlier result shows the same users ticked.
            If InStr(T_Warrant.Text, Lists(i - 1).Item("UUID").ToString, CompareMethod.Text) > 0 Then
                Rb.IsChecked = True
            End If
            Tr.Header = Rb
            ' The UUID kept in Tag is what CheckUserID appends.
            Tr.Tag = Lists(i - 1).Item("UUID").ToString
            Tt.Items.Add(Tr)
        Next i

    End Sub

    Private Sub IsAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles IsAll.Click
        For i As Integer = 1 To TV.Items.Count
            Dim Tt As C1.WPF.C1TreeViewItem = TV.Items(i - 1)
            If Tt.HasItems Then
                CheckUser(Tt)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sets each descendant CheckBox header to IsAll's state; department headers are strings, so
    ''' their cast fails, On Error Resume Next moves on, and the recursion still reaches their
    ''' children.
    ''' </summary>
    Private Sub CheckUser(ByVal Tr As C1.WPF.C1TreeViewItem)
        Dim Rb As New CheckBox
        On Error Resume Next
        For j As Integer = 1 To Tr.Items.Count
            Dim Cb As C1.WPF.C1TreeViewItem = Tr.Items(j - 1)
            Rb = Cb.Header
            Rb.IsChecked = IsAll.IsChecked
            If Cb.HasItems Then
                CheckUser(Cb)
            End If
        Next j
    End Sub
    Private Sub CheckUserID(ByVal Tr As C1.WPF.C1TreeViewItem)
        Dim Rb As New CheckBox
        On Error Resume Next
        For Each Cb As C1.WPF.C1TreeViewItem In Tr.Items
            ' TryCast gives Nothing for department items, so only user items with a ticked
            ' CheckBox add a comma and their UUID.
            Rb = TryCast(Cb.Header, CheckBox)
            If Rb IsNot Nothing AndAlso Rb.IsChecked = True Then T_Warrant.Text = T_Warrant.Text & "," & Cb.Tag.ToString
            If Cb.HasItems Then
                CheckUserID(Cb)
            End If
        Next
    End Sub

End Class
