' Partial Report page code that changes records of the current report table: it sets or clears a
' lock flag on the selected grid rows, renumbers SEQ in display order, shows the selected row's ID
' in a dialog, and opens the entry view for a new record. Each action reads the same two controls,
' the first child of GridQY as the data grid and the tree inside the first child of GridGT, and
' most refuse to run unless a tree node that is not of type "G" is selected. Database writes go
' through the shared CmdB command as a batch of TransactionItem updates against MainTable, and the
' grid cells are changed in the same loop so the list matches without reloading.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.DataGrid
Imports C1.WPF.Toolbar
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear
Imports C1.WPF

Partial Public Class Report
    Inherits Page

#Region "报表_管理"

    ''' <summary>
    ''' Clears the lock on every selected row: REPORTLOCK becomes '0' in MainTable and the lock cell
    ''' becomes an empty string. The checks run in a fixed order, each showing its own message and
    ''' returning: a tree node is selected, it is not of type G, a row is selected, that row is not
    ''' a String, and a lock column is present.
    ''' </summary>
    Private Sub ManualUnLock()
        Dim mDV As SCDataView = GridQY.Children(0)
        Dim TreeGroup As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        GetTreeID(TreeGroup)
        If TreeGroup.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report130"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If GetTreeType(TreeGroup) = "G" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report131"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If mDV.DataView.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report132"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' A selected item that is a plain String rather than a row object is turned away like no
        ' selection, since the loops below read its ID column.
        If mDV.DataView.SelectedItem.GetType().ToString = "System.String" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report132"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The grid must show a lock column under the '[锁]' or the '[LOCK]' header; only when UUID
        ' equals the one literal shown is this check waived, and then, with neither column
        ' present, neither branch below runs.
        If Not mDV.DataView.Columns.Contains("[锁]") AndAlso Not mDV.DataView.Columns.Contains("[LOCK]") AndAlso UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report133"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The two header branches are independent, so a grid carrying both columns gets two
        ' batches, each clearing its own cell.
        If mDV.DataView.Columns.Contains("[锁]") Then
            mDV.DataView.Refresh(False)
            ' With an empty MainTable no batch is built and the cells are left as they were.
            If MainTable <> "" Then
                ' CmdB is shared by these methods, so each batch starts from ClearCmdB before its
                ' items are queued.
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Transaction
                ' Rr runs from 1 so each item is read at Rr - 1; with three rows selected the
                ' batch holds three UPDATEs, one per ID.
                For Rr As Integer = 1 To mDV.DataView.SelectedItems.Count
                    Dim mDI As New TransactionItem
                    mDV.DataView.SelectedItems(Rr - 1).item("锁") = ""
                    ' Single quotes in the ID are doubled so it stays inside the SQL literal: an
                    ' ID of a'b is written as 'a''b'.
                    mDI.CommandText = "UPDATE " & MainTable & " SET REPORTLOCK = '0' WHERE ID='" + (mDV.DataView.SelectedItems(Rr - 1).Item("ID") & "").Replace("'", "''") + "'"
                    mDI.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(mDI)
                Next
                ' All queued UPDATEs run as one transaction after the loop, so the cells have
                ' already been changed by the time the database is written.
                CmdB.Execute()
            End If
        End If
        If mDV.DataView.Columns.Contains("[LOCK]") Then
            mDV.DataView.Refresh(False)
            If MainTable <> "" Then
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Transaction
                For Rr As Integer = 1 To mDV.DataView.SelectedItems.Count
                    Dim mDI As New TransactionItem
                    mDV.DataView.SelectedItems(Rr - 1).item("LOCK") = ""
                    mDI.CommandText = "UPDATE " & MainTable & " SET REPORTLOCK = '0' WHERE ID='" + (mDV.DataView.SelectedItems(Rr - 1).Item("ID") & "").Replace("'", "''") + "'"
                    mDI.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(mDI)
                Next
                CmdB.Execute()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of ManualUnLock that sets REPORTLOCK to '1'; the '[锁]' column shows 锁定 and the
    ''' '[LOCK]' column shows True. Unlike unlocking, there is no UUID exception for the column
    ''' check, so with neither column present it stops.
    ''' </summary>
    Private Sub ManualLock()
        Dim mDV As SCDataView = GridQY.Children(0)
        Dim TreeGroup As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If TreeGroup.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report135"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If GetTreeType(TreeGroup) = "G" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report136"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If mDV.DataView.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report137"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If mDV.DataView.SelectedItem.GetType().ToString = "System.String" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report137"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If Not mDV.DataView.Columns.Contains("[锁]") And Not mDV.DataView.Columns.Contains("[LOCK]") Then
            C1MessageBox.Show(Application.Current.Resources("C_Report138"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If mDV.DataView.Columns.Contains("[锁]") Then
            mDV.DataView.Refresh(False)
            If MainTable <> "" Then
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Transaction
                For Rr As Integer = 1 To mDV.DataView.SelectedItems.Count
                    Dim mDI As New TransactionItem
                    mDV.DataView.SelectedItems(Rr - 1).item("锁") = "锁定"
                    mDI.CommandText = "UPDATE " & MainTable & " SET REPORTLOCK = '1' WHERE ID='" + (mDV.DataView.SelectedItems(Rr - 1).Item("ID") & "").Replace("'", "''") + "'"
                    mDI.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(mDI)
                Next
                CmdB.Execute()
            End If
        End If
        If mDV.DataView.Columns.Contains("[LOCK]") Then
            ' The focused row's LOCK cell is set before Refresh and before the MainTable check, so
            ' it shows True even when MainTable is empty and nothing is written.
            mDV.DataView.SelectedItem.item("LOCK") = "True"
            mDV.DataView.Refresh(False)
            If MainTable <> "" Then
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Transaction
                For Rr As Integer = 1 To mDV.DataView.SelectedItems.Count
                    Dim mDI As New TransactionItem
                    mDV.DataView.SelectedItems(Rr - 1).Item("LOCK") = "True"
                    mDI.CommandText = "UPDATE " & MainTable & " SET REPORTLOCK = '1' WHERE ID='" + (mDV.DataView.SelectedItems(Rr - 1).Item("ID") & "").Replace("'", "''") + "'"
                    mDI.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(mDI)
                Next
                CmdB.Execute()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the grid's current row order as SEQ values in MainTable once the user confirms.
    ''' Besides the tree checks, the selected node's Tag, less its last character, must pass
    ''' GetTempUID; only then is the question asked.
    ''' </summary>
    Private Sub SaveSEQ()
        Dim mDV As SCDataView = GridQY.Children(0)
        Dim TreeGroup As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If TreeGroup.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report097"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If GetTreeType(TreeGroup) = "G" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report098"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Left keeps all but the final character of the Tag: a Tag of 'R105' gives 'R10'.
        Dim SelRID As String = Left(CType(TreeGroup.SelectedItem, FrameworkElement).Tag, CType(TreeGroup.SelectedItem, FrameworkElement).Tag.length - 1)
        If Not GetTempUID(SelRID) Then
            C1MessageBox.Show(Application.Current.Resources("C_Report079"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        C1MessageBox.Show("是否保存顺序？", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question, Sub(wpfmessageBoxResult)
                                                                                                  ' The dialog result arrives in this callback after
                                                                                                  ' SaveSEQ has already returned. Any answer but Yes
                                                                                                  ' saves nothing.
                                                                                                  If wpfmessageBoxResult = MessageBoxResult.Yes Then
                                                                                                      ClearCmdB()
                                                                                                      ' The per-row UPDATEs are queued and run as one transaction: if one fails,
                                                                                                      ' none is written and the error is shown.
                                                                                                      CmdB.CommandText = "A"
                                                                                                      CmdB.CommandType = DbCommandType.Text
                                                                                                      CmdB.ExecuteType = DbExecuteType.Transaction
                                                                                                      Dim SQLstr As String
                                                                                                      ' Rows are walked in Viewport order, the order the
                                                                                                      ' grid currently presents, and position i gets i *
                                                                                                      ' 100: the first row 100, the fourth 400.
                                                                                                      For i As Integer = 1 To mDV.DataView.Viewport.Rows.Count
                                                                                                          Dim R As DataRow = mDV.DataView.Viewport.Rows(i - 1).DataItem
                                                                                                          ' IDs have their single quotes doubled as in the
                                                                                                          ' lock methods, while SEQ is written as text.
                                                                                                          SQLstr = "update " & MainTable & " set SEQ='" & (i * 100).ToString & "' where ID='" & R("ID").ToString.Replace("'", "''") & "'"
                                                                                                          CmdB.Transaction.Add(New TransactionItem With {.CommandText = SQLstr, .CommandType = DbCommandType.Text})
                                                                                                          ' Writing the same value into the bound row keeps
                                                                                                          ' the grid in step with the table without reloading
                                                                                                          ' it, where the list shows SEQ.
                                                                                                          If R.OwnerTable.Columns.Contains("SEQ") Then R("SEQ") = i * 100
                                                                                                      Next
                                                                                                      ' A non-empty ErrMsg is passed through GetErrorCode
                                                                                                      ' before it is shown; the grid rows already hold the
                                                                                                      ' new SEQ values either way.
                                                                                                      Dim CR As DbCommandExecuteResult = CmdB.Execute()
                                                                                                      If CR.ErrMsg <> "" Then C1MessageBox.Show(GetErrorCode(CR.ErrMsg), MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                                                                                  End If
                                                                                              End Sub)

    End Sub

    ''' <summary>
    ''' Opens a fixed-size modal Prompt window, with Type 0, showing the table name and the ID of
    ''' the selected row.
    ''' </summary>
    Private Sub ViewID()
        Dim mDV As SCDataView = GridQY.Children(0)
        If mDV.DataView.SelectedIndex = -1 Then Exit Sub
        ' SelectedIndex is used as a position in Rows; -1 means no selection and returns
        ' above.
        Dim R As DataRow = mDV.DataView.Rows(mDV.DataView.SelectedIndex).DataItem
        Dim W As New C1Window
        Dim M As New Prompt
        W.Style = Application.Current.Resources("C1WindowStyle")
        W.Header = MsgT1
        M.W = W
        M.Type = 0
        M.BT = "TableName:" & MainTable
        M.NR = R("ID")
        W.Content = M
        W.ShowMaximizeButton = False
        W.ShowMinimizeButton = False
        W.IsResizable = False
        W.CenterOnScreen()
        W.ShowModal()
    End Sub

    ''' <summary>
    ''' Opens the entry view for a new record of the report chosen in the tree, either by navigating
    ''' this page or in a floating C1Window, as chosen by the node's settings. The node's header
    ''' must be a StackPanel whose second child is a TextBlock; that TextBlock's Tag holds
    ''' comma-separated settings and its Text supplies the window title.
    ''' </summary>
    Private Sub B_Add_Click(sender As Object, e As RoutedEventArgs)
        Dim mDV As SCDataView = GridQY.Children(0)
        Dim TreeGroup As C1TreeView = CType(GridGT.Children(0), SCTreeView).TreeGroup
        If TreeGroup.SelectedItem Is Nothing Then
            C1MessageBox.Show(Application.Current.Resources("C_Report031"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        If GetTreeType(TreeGroup) = "G" Then
            C1MessageBox.Show(Application.Current.Resources("C_Report032"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim RID As String = GetTreeID(TreeGroup)
        Dim mSP As New StackPanel
        Dim mTB As New TextBlock
        mSP = TreeGroup.SelectedItem.Header
        mTB = mSP.Children(1)
        Dim A() As String
        ' Fields are read by position: 0 is the width, 1 the height, 2 whether maximizing and
        ' resizing stay on, 4 whether to use a window, so the Tag needs at least five fields. For
        ' example '900,600,False,0,True' opens a 900 by 600 window that can be neither maximized
        ' nor resized.
        A = Split(mTB.Tag.ToString, ",")
        ' A(4) is text compared with the Boolean False through VB conversion, so 'False' navigates
        ' in place and 'True' opens the window.
        If A(4) = False Then
            ' In-page navigation passes RID and TYPE=1 with an empty ID, JM=0, FH=R and MGID as
            ' GID.
            Me.NavigationService.Navigate(New Uri("/Report/ReportView.xaml?RID=" & RID & "&TYPE=1&ID=&JM=0&FH=R&FDID=&GID=" & MGID, UriKind.Relative))
        Else
            Dim W As New C1Window
            Dim RV As New ReportView
            W.Style = Application.Current.Resources("C1WindowStyle")
            ' In the window case JM is '1', ReportView's own close button is hidden, and RV.W
            ' hands the view its host window.
            RV.TYPE = "1"
            RV.RID = RID
            RV.B_Close.Visibility = Visibility.Collapsed
            RV.JM = "1"
            RV.W = W
            W.Content = RV
            W.CenterOnScreen()
            ' Width and Height come straight from the text fields and are applied after
            ' CenterOnScreen has run.
            W.Width = A(0)
            W.Height = A(1)
            W.IsActive = False
            If A(2) = "False" Then
                W.ShowMaximizeButton = False
                ' IsResizable copies the just-cleared flag, so both turn off together; for any
                ' other A(2) value both keep their defaults.
                W.IsResizable = W.ShowMaximizeButton
            End If
            W.Header = Application.Current.Resources("C_Report033") & "-" & mTB.Text.ToString
            ' Handlers are attached before Show so the window's state changes and its closing
            ' reach this page.
            AddHandler W.WindowStateChanged, AddressOf WindowStateChanged
            AddHandler W.Closed, AddressOf MTBClosed
            W.Show()
        End If
    End Sub

#End Region

End Class
