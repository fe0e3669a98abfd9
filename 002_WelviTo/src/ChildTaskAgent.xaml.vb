' Lets the current user pick another enabled user to act for them, recorded as a SYS_AGENTTASK row
' keyed by UUID, or withdraw that choice. On load, one batch reads any existing row and the other
' enabled users. If a row exists, OK is disabled and that row's user is preselected; otherwise
' Retrieve is disabled. OK inserts the row, Retrieve deletes it, and both then close the host
' window W.
Imports System.Windows
Imports System.Data.Wpf.Sqlite
Imports C1.WPF

Public Class ChildTaskAgent

    ''' <summary>
    ''' Host window; it must be assigned before any button is clicked, since Retrieve, Cancel and OK
    ''' all close it.
    ''' </summary>
    Public W As C1Window

    Private Sub ChildTaskAgent_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Detaching the handler means a second Loaded event cannot fill the user list twice.
        RemoveHandler Loaded, AddressOf ChildTaskAgent_Loaded
        Call ClearCmdB()
        ' Both statements run as one batch, so ReaderDataSet(0) holds this row and
        ' ReaderDataSet(1) holds the user list. Quotes are doubled, so O'Neil becomes O''Neil.
        CmdB.CommandText = "SELECT * FROM SYS_AGENTTASK WHERE UUID='" & Replace(UUID, "'", "''") & "';"
        CmdB.CommandText += "SELECT USERNAME,UUID FROM SYS_USER WHERE UUID <>'" & Replace(UUID, "'", "''") & "' AND ISENABLE='1' ORDER BY USERNAME"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim R1 = CmdB.Execute
        If R1.ErrMsg = "" Then
            If R1.ReaderDataSet(0).Rows.Count > 0 Then
                OKButton.IsEnabled = False
            Else
                Retrieve.IsEnabled = False
            End If
            ' The loop is 1-based, so rows are read at I - 1. With zero users the body never runs.
            For I = 1 To R1.ReaderDataSet(1).Rows.Count
                Dim x1 As New C1ComboBoxItem
                x1.Content = R1.ReaderDataSet(1).Rows(I - 1)("USERNAME")
                x1.Tag = R1.ReaderDataSet(1).Rows(I - 1)("UUID")
                If R1.ReaderDataSet(0).Rows.Count > 0 Then
                    ' If the stored AUID matches no listed user, nothing is preselected.
                    If R1.ReaderDataSet(1).Rows(I - 1)("UUID") = R1.ReaderDataSet(0).Rows(0)("AUID") Then x1.IsSelected = True
                End If
                C_UserList.Items.Add(x1)
            Next
            R1.ReaderDataSet = Nothing
            R1 = Nothing
            GC.Collect()
        Else
            C1MessageBox.Show(R1.ErrMsg, MsgT3 & "E0073", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub Retrieve_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Retrieve.Click
        Call ClearCmdB()
        ' Removes every row for this UUID.
        CmdB.CommandText = "DELETE FROM SYS_AGENTTASK WHERE UUID ='" & Replace(UUID, "'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim R1 = CmdB.Execute
        If R1.ErrMsg = "" Then
            C1MessageBox.Show(Application.Current.Resources("C_HOME036"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Tip)
            W.Close()
            R1.ReaderResult = Nothing
            R1 = Nothing
            GC.Collect()
        Else
            C1MessageBox.Show(R1.ErrMsg, MsgT3 & "E0074", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Cancel.Click
        W.Close()
    End Sub

    Private Sub OK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        If C_UserList.SelectedIndex = -1 Then
            C1MessageBox.Show(Application.Current.Resources("C_HOME037"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Call ClearCmdB()
        ' The item's Tag holds the user UUID set during load. TYPE and NTC are always written as 1
        ' and 0.
        CmdB.CommandText = "INSERT INTO SYS_AGENTTASK(UUID,AUID,TYPE,NTC) VALUES('" & Replace(UUID, "'", "''") & "','" & Replace(Convert.ToString(C_UserList.SelectedItem.Tag), "'", "''") & "',1,0)"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim R1 = CmdB.Execute
        If R1.ErrMsg = "" Then
            C1MessageBox.Show(Application.Current.Resources("C_HOME038"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Tip)
            W.Close()
            R1.ReaderResult = Nothing
            R1 = Nothing
            GC.Collect()
        Else
            C1MessageBox.Show(R1.ErrMsg, MsgT3 & "E0075", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End If
    End Sub

End Class
