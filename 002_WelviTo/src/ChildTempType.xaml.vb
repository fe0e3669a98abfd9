' Proposes a template number for a group and reserves it when the user confirms a number and name.
' On load it reads the group's prefix and counter from SYS_GROUP and fills the number box. The OK
' and Return buttons each require both fields and reject them if any SYS_VIEW_TEMPLATE row already
' uses either value; otherwise they raise the group counter and close the host window with a flag
' in its Tag. The opener must set W and GID before the control loads, as B_List_Click does for
' ChildTemplate. Every query goes through the shared CmdB command, which ClearCmdB resets before
' each use.
Imports System.Data.Wpf.Sqlite

Public Class ChildTempType
    Public W As C1.WPF.C1Window
    Public GID As String
    Private Sub ChildTempType_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler makes this setup run only once, even if Loaded fires again when
        ' the control re-enters the visual tree.
        RemoveHandler Me.Loaded, AddressOf ChildTempType_Loaded
        ' Any VerID other than 1 to 4 leaves R1 to R3 as the XAML declares them.
        If VerID = 1 OrElse VerID = 2 OrElse VerID = 4 Then
            R1.Visibility = Windows.Visibility.Collapsed : R2.Visibility = Windows.Visibility.Collapsed : R3.Visibility = Windows.Visibility.Collapsed
        ElseIf VerID = 3 Then
            R1.Visibility = Windows.Visibility.Visible : R2.Visibility = Windows.Visibility.Visible : R3.Visibility = Windows.Visibility.Visible
        End If
        ClearCmdB()
        ' Single quotes are doubled so that GID is kept inside the SQL string literal.
        CmdB.CommandText = "SELECT GROUPNUMBER,MAXID FROM SYS_GROUP WHERE GID='" & Replace(GID, "'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text : CmdB.ExecuteType = DbExecuteType.Reader
        Dim R As DbCommandExecuteResult = CmdB.Execute
        If R.ErrMsg = "" Then
            If R.ReaderResult.Rows.Count > 0 Then
                ' The proposal is the prefix, a dash, and ten times the counter padded to six
                ' digits. For example, GROUPNUMBER "A" and MAXID 7 give "A-000070". If no group
                ' row is found, the box stays empty and OK will refuse.
                Me.T_Number.Text = R.ReaderResult.Rows(0).Item("GROUPNUMBER") + "-" + Format(R.ReaderResult.Rows(0).Item("MAXID") * 10, "000000")
            End If
            R.ReaderResult = Nothing : R = Nothing : GC.Collect()
        Else
            C1.WPF.C1MessageBox.Show(R.ErrMsg, MsgT3 & "E3047")
        End If
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        If Me.T_Number.Text = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_New009"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If Me.T_Name.Text = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_New010"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ClearCmdB()
        ' A clash on either the number or the name is enough to block, so both values must be new.
        CmdB.CommandText = "Select RID from SYS_VIEW_TEMPLATE Where TEMPLATENUMBER='" + Replace(Me.T_Number.Text, "'", "''") + "' Or TEMPLATENAME='" + Replace(Me.T_Name.Text, "'", "''") + "'"
        CmdB.CommandType = DbCommandType.Text : CmdB.ExecuteType = DbExecuteType.Reader
        Dim R As DbCommandExecuteResult = CmdB.Execute
        If R.ErrMsg = "" Then
            If R.ReaderResult.Rows.Count > 0 Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_New011"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Else
                ' The counter is raised only after the duplicate check passes, so the next load
                ' proposes the following multiple of ten.
                Call SetMAXID()
                ' OK sets Tag to True and Return sets it to False; this is the only difference
                ' between the two handlers. Cancel leaves Tag unchanged.
                W.Tag = True : W.Close()
            End If
        Else
            C1.WPF.C1MessageBox.Show(R.ErrMsg, MsgT3 & "E4015")
        End If
        R.ReaderResult = Nothing : GC.Collect()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        W.Close()
    End Sub

    Private Sub ReturnButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ReturnButton.Click
        If Me.T_Number.Text = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_New009"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        If Me.T_Name.Text = "" Then
            C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_New010"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ClearCmdB()
        CmdB.CommandText = "Select RID FROM SYS_VIEW_TEMPLATE WHERE TEMPLATENUMBER='" & Replace(Me.T_Number.Text, "'", "''") & "' OR TEMPLATENAME='" & Replace(Me.T_Name.Text, "'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text : CmdB.ExecuteType = DbExecuteType.Reader
        Dim R As DbCommandExecuteResult = CmdB.Execute
        If R.ErrMsg = "" Then
            If R.ReaderResult.Rows.Count > 0 Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_New011"), MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
            Else
                Call SetMAXID()
                W.Tag = False : W.Close()
            End If
        Else
            C1.WPF.C1MessageBox.Show(R.ErrMsg, MsgT3)
        End If
        R.ReaderResult = Nothing : GC.Collect()
    End Sub

    Private Sub SetMAXID()
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_GROUP SET MAXID = MAXID + 1 WHERE GID='" & Replace(GID, "'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text : CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim R As DbCommandExecuteResult = CmdB.Execute
        ' If the update fails, the error is shown, but the calling handler still closes the
        ' window.
        If R.ErrMsg <> "" Then C1.WPF.C1MessageBox.Show(R.ErrMsg, MsgT3 & "E3048")
        R = Nothing : GC.Collect()
    End Sub

    Private Sub B_List_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles B_List.Click
        ' This local W hides the field W, so the template list gets its own modal window and the
        ' current dialog stays open.
        Dim W As New C1.WPF.C1Window, M As New ChildTemplate
        W.Style = Application.Current.Resources("C1WindowStyle")
        M.GID = GID : M.W = W : W.Content = M : W.ShowMaximizeButton = False : W.ShowMinimizeButton = False : W.IsResizable = False : W.Header = CStr(Application.Current.Resources("P_Report007")) : W.CenterOnScreen() : W.ShowModal()
    End Sub

    Private Sub OKLibrary_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKLibrary.Click
        ' Opens the address with the system's default handler.
        System.Diagnostics.Process.Start("http://www.reportsite.example/forum.php?mod=forumdisplay&fid=94")
    End Sub
End Class
