' Edits the permission rows stored in SYS_PURVIEW for the record identified by RID, inside the
' C1Window W that hosts this control. On load it reads the existing permission rows, the other
' templates, all users and all user groups. It merges the existing permissions onto the user rows
' (DT3) and the group rows (DT4), and DataPurview shows one of the two depending on TabType. The
' bulk-edit handlers write into whichever rows the grid currently shows. OKButton replaces every
' SYS_PURVIEW row for RID with the checked users and groups, and CopyTemplatePurview replaces them
' with another template's rows and then reloads. W and RID must be set before the control's Loaded
' event fires.
Imports C1.WPF
Imports System.Data.Wpf.Sqlite

Partial Public Class ChildUser
    Inherits UserControl
    '******************************************************************************************************
    Public W As C1.WPF.C1Window
    ''' <summary>
    ''' Key of the record being edited. Every query and write in this control filters SYS_PURVIEW by
    ''' it, and it is excluded from the copy-source template list.
    ''' </summary>
    Public RID As String
    ''' <summary>
    ''' DT1 holds the saved SYS_PURVIEW rows for RID, DT2 the candidate source templates, DT3 one
    ''' row per user, and DT4 one row per user group. DT3 and DT4 carry the editable permission
    ''' columns that OKButton saves.
    ''' </summary>
    Dim DT1, DT2, DT3, DT4 As System.Data.Wpf.Sqlite.DataTable
    '******************************************************************************************************
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        ' Closes without writing anything, and W.Tag is left unset, unlike the successful save
        ' path.
        W.Close()
    End Sub
    '******************************************************************************************************
    Private Sub ChildUser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The handler detaches itself, so the data loads only on the first Loaded event and not
        ' again if the control is unloaded and reattached.
        RemoveHandler Me.Loaded, AddressOf ChildUser_Loaded
        '----------------------------------------------------------------------
        If VerID = 3 Then
            T1.Visibility = Windows.Visibility.Visible
            T2.Visibility = Windows.Visibility.Visible
            T3.Visibility = Windows.Visibility.Visible
            CopyREC.Visibility = Windows.Visibility.Visible
            CopyTBV.Visibility = Windows.Visibility.Visible
            CopyButton.Visibility = Windows.Visibility.Visible
            TempList.Visibility = Windows.Visibility.Visible
            TabType.Visibility = Windows.Visibility.Visible
            DataPurview.Height = 336
            DataPurview.Margin = New Thickness(0, 22, 0, 0)
        Else
            ' In any other version these controls are collapsed, which leaves TabType at its
            ' initial selection, and the grid takes back the 22 units at the top.
            T1.Visibility = Windows.Visibility.Collapsed
            T2.Visibility = Windows.Visibility.Collapsed
            T3.Visibility = Windows.Visibility.Collapsed
            CopyREC.Visibility = Windows.Visibility.Collapsed
            CopyTBV.Visibility = Windows.Visibility.Collapsed
            CopyButton.Visibility = Windows.Visibility.Collapsed
            TempList.Visibility = Windows.Visibility.Collapsed
            TabType.Visibility = Windows.Visibility.Collapsed
            DataPurview.Height = 358
            DataPurview.Margin = New Thickness(0, 0, 0, 0)
        End If

        ' Runs only after the layout switch above, so the grid is sized before it is filled.
        LoadUserData()
    End Sub
    '******************************************************************************************************
    Private Sub LoadUserData()
        ' Runs two reader batches in sequence. The second runs only if the first returns no error
        ' message, and every exit path resets DataPurview.IsLoading.
        Try
            '----------------------------------------------------------------------------------------------------------------------------------------------------------------
            ClearCmdB()
            ' Both statements go in one batch, separated by the semicolon. The reader returns one
            ' result set per statement, in order: index 0 holds this record's permissions and
            ' index 1 holds the templates.
            SQL = "SELECT * FROM SYS_PURVIEW WHERE RID='" & RID & "';"
            ' Lists the templates whose UUID column contains the current UUID as a substring,
            ' leaving out this record itself, in TEMPLATENUMBER order.
            SQL += "SELECT RID,TEMPLATENAME FROM SYS_VIEW_TEMPLATE WHERE UUID LIKE '%" & UUID & "%' AND RID<>'" & RID & "' ORDER BY TEMPLATENUMBER"
            With CmdB
                .CommandText = SQL
                .CommandType = DbCommandType.Text
                .ExecuteType = DbExecuteType.Reader
                '------------------------------------------------------
                Dim ER As DbCommandExecuteResult = CmdB.Execute
                '----------------------------------------------------------------------------------------------------------------------------------------------------------------
                If ER.ErrMsg = "" Then
                    DT1 = ER.ReaderDataSet(0)
                    DT2 = ER.ReaderDataSet(1)
                    '----------------------------------------------------------------------------------------------------------------------------------------------------------------
                    TempList.Items.Clear()
                    ' The loop counts from 1 and indexes rows with TI - 1. An empty DT2 leaves
                    ' TempList empty, and CopyButton then warns that no source is selected.
                    For TI = 1 To DT2.Rows.Count
                        Dim CT As New C1.WPF.C1ComboBoxItem
                        ' The template's RID goes into Tag, and CopyTemplatePurview reads it back
                        ' as the copy source.
                        CT.Tag = DT2.Rows(TI - 1)("RID")
                        CT.Content = DT2.Rows(TI - 1)("TEMPLATENAME")
                        TempList.Items.Add(CT)
                    Next
                    '----------------------------------------------------------------------------------------------------------------------------------------------------------------
                    ClearCmdB()
                    ' The grid is unbound and marked as loading while the second query runs, so it
                    ' never shows a half-merged table.
                    DataPurview.IsLoading = True
                    DataPurview.ItemsSource = Nothing
                    ' Users come with the permission columns already filled with defaults. 选择
                    ' starts as the text 'FALSE', 修改, 删除 and 查阅 start as the number 0 (the 0–4
                    ' levels set by C_EDV), and the rest start as the text '0'. These Chinese
                    ' aliases are the column names that the grid handlers and OKButton read and
                    ' write.
                    SQL = "Select UUID,'FALSE' As 选择,USERNAME As 用户姓名,DEPTNAME As 所属部门,CUSTOMTEXT1 As 自定义字符1,CUSTOMTEXT2 As 自定义字符2,CUSTOMTEXT3 As 自定义字符3,'0' As 填报,0 As 修改,0 As 删除,0 As 查阅,'0' As 导出,'0' As 打印,'0' As 批量导出,'0' As 批量导入,'0' As 手动解锁,'0' As 手动加锁 from SYS_VIEW_USER Order by SEQ;"
                    ' Groups are keyed by UGID and have no CUSTOMTEXT columns, which is why
                    ' TabType hides grid columns 4 to 6 for them.
                    SQL &= "Select UGID,'FALSE' As 选择,USERSNAME As 用户姓名,USERSREMARK As 所属部门,'0' As 填报,0 As 修改,0 As 删除,0 As 查阅,'0' As 导出,'0' As 打印,'0' As 批量导出,'0' As 批量导入,'0' As 手动解锁,'0' As 手动加锁 from SYS_USERS Order by SEQ"
                    CmdB.CommandText = SQL
                    CmdB.ExecuteType = DbExecuteType.Reader
                    ' Inside the With block, so this sets CmdB.CommandType.
                    .CommandType = DbCommandType.Text
                    ER = CmdB.Execute
                    '------------------------------------------------------
                    If DT3 IsNot Nothing Then DT3 = Nothing
                    '------------------------------------------------------
                    If ER.ErrMsg = "" Then
                        '------------------------------------------------------
                        DT3 = ER.ReaderDataSet(0)
                        ' The second result set here is the groups query, unlike the first batch,
                        ' where index 1 held the templates.
                        DT4 = ER.ReaderDataSet(1)
                        '------------------------------------------------------
                        ER.ReaderDataSet = Nothing
                        ' For each saved permission row, the matching user row (same UUID) is
                        ' marked as selected and gets the saved flags. Exit For stops at the first
                        ' match. Saved rows that match no user are left for the group pass below.
                        ' Cost is rows in DT1 times rows in DT3.
                        For TI = 0 To DT1.Rows.Count - 1
                            For TL = 0 To DT3.Rows.Count - 1
                                If DT1.Rows(TI)("UUID") = DT3.Rows(TL)("UUID") Then
                                    DT3.Rows(TL)("选择") = True
                                    DT3.Rows(TL)("填报") = DT1.Rows(TI)("REPORTADD")
                                    DT3.Rows(TL)("修改") = DT1.Rows(TI)("REPORTEDIT")
                                    DT3.Rows(TL)("删除") = DT1.Rows(TI)("REPORTDEL")
                                    DT3.Rows(TL)("查阅") = DT1.Rows(TI)("REPORTVIEW")
                                    DT3.Rows(TL)("导出") = DT1.Rows(TI)("REPORTOUT")
                                    DT3.Rows(TL)("打印") = DT1.Rows(TI)("REPORTPRINT")
                                    DT3.Rows(TL)("批量导出") = DT1.Rows(TI)("BATCHEXPORT")
                                    DT3.Rows(TL)("批量导入") = DT1.Rows(TI)("BULKIMPORT")
                                    ' The mapping is REPORTUNLOCK to 手动解锁 and REPORTISLOCK to
                                    ' 手动加锁. OKButton writes the same pairs back, so a load
                                    ' followed by a save keeps the values.
                                    DT3.Rows(TL)("手动解锁") = DT1.Rows(TI)("REPORTUNLOCK")
                                    DT3.Rows(TL)("手动加锁") = DT1.Rows(TI)("REPORTISLOCK")
                                    Exit For
                                End If
                            Next
                        Next

                        ' Group permissions share SYS_PURVIEW's UUID column, where OKButton stores
                        ' the group's UGID, so DT1.UUID is compared with DT4.UGID here.
                        For TI = 0 To DT1.Rows.Count - 1
                            For TL = 0 To DT4.Rows.Count - 1
                                If DT1.Rows(TI)("UUID") = DT4.Rows(TL)("UGID") Then
                                    DT4.Rows(TL)("选择") = True
                                    DT4.Rows(TL)("填报") = DT1.Rows(TI)("REPORTADD")
                                    DT4.Rows(TL)("修改") = DT1.Rows(TI)("REPORTEDIT")
                                    DT4.Rows(TL)("删除") = DT1.Rows(TI)("REPORTDEL")
                                    DT4.Rows(TL)("查阅") = DT1.Rows(TI)("REPORTVIEW")
                                    DT4.Rows(TL)("导出") = DT1.Rows(TI)("REPORTOUT")
                                    DT4.Rows(TL)("打印") = DT1.Rows(TI)("REPORTPRINT")
                                    DT4.Rows(TL)("批量导出") = DT1.Rows(TI)("BATCHEXPORT")
                                    DT4.Rows(TL)("批量导入") = DT1.Rows(TI)("BULKIMPORT")
                                    DT4.Rows(TL)("手动解锁") = DT1.Rows(TI)("REPORTUNLOCK")
                                    DT4.Rows(TL)("手动加锁") = DT1.Rows(TI)("REPORTISLOCK")
                                    Exit For
                                End If
                            Next
                        Next

                        ' Binds the table for the current tab. Users are at index 0 and groups at
                        ' any other index.
                        If TabType.SelectedIndex = 0 Then
                            DataPurview.ItemsSource = DT3.Rows.ToList
                        Else
                            DataPurview.ItemsSource = DT4.Rows.ToList
                        End If

                        ' Cleared only after binding, so the loading indicator covers the merge as
                        ' well.
                        DataPurview.IsLoading = False
                    Else
                        DataPurview.IsLoading = False
                        ' The second query failed. The grid stays unbound, DT3 stays Nothing, and
                        ' the bulk handlers and OKButton do nothing.
                        C1MessageBox.Show(ER.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    End If
                Else
                    ' The first query failed, so DT1 and DT2 are not refreshed and the second
                    ' query never runs.
                    DataPurview.IsLoading = False
                    C1MessageBox.Show(ER.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
                '----------------------------------------------------------------------------------------------------------------------------------------------------------------
                ER.ReaderResult = Nothing
                ' Forces a collection after each load, including the reloads that follow a
                ' template copy.
                GC.Collect()
            End With
            '----------------------------------------------------------------------------------------------------------------------------------------------------------------
        Catch ex As Exception
            ' Any exception, such as an expected column missing from a result set, ends the load
            ' with the grid's loading state reset and the message shown.
            DataPurview.IsLoading = False
            C1MessageBox.Show(ex.Message, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub
    '******************************************************************************************************
    Private Sub IsAll_Click(sender As Object, e As RoutedEventArgs) Handles IsAll.Click
        ' Only DT3 is checked. The loop goes over DataPurview.Rows, so it changes only the users
        ' or only the groups, whichever tab is showing. Writing through DataItem updates the bound
        ' row in DT3 or DT4, and that is what OKButton saves.
        If DT3 IsNot Nothing Then
            ' The loop counts from 1 and indexes with I - 1. An empty grid skips the loop.
            For I = 1 To DataPurview.Rows.Count
                DataPurview.Rows(I - 1).DataItem("选择") = IsAll.IsChecked
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets 填报 on every row in view to the checkbox state. The same pattern covers 导出, 打印, 批量导出 and
    ''' 批量导入 below.
    ''' </summary>
    Private Sub IsFill_Click(sender As Object, e As RoutedEventArgs) Handles IsFill.Click
        If DT3 IsNot Nothing Then
            For I = 1 To DataPurview.Rows.Count
                DataPurview.Rows(I - 1).DataItem("填报") = IsFill.IsChecked
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies IsOut's check state into 导出 for the visible rows only.
    ''' </summary>
    Private Sub IsOut_Click(sender As Object, e As RoutedEventArgs) Handles IsOut.Click
        If DT3 IsNot Nothing Then
            For I = 1 To DataPurview.Rows.Count
                DataPurview.Rows(I - 1).DataItem("导出") = IsOut.IsChecked
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies IsPrint's check state into 打印 for the visible rows only.
    ''' </summary>
    Private Sub IsPrint_Click(sender As Object, e As RoutedEventArgs) Handles IsPrint.Click
        If DT3 IsNot Nothing Then
            For I = 1 To DataPurview.Rows.Count
                DataPurview.Rows(I - 1).DataItem("打印") = IsPrint.IsChecked
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies IsOutput's check state into 批量导出 for the visible rows only.
    ''' </summary>
    Private Sub IsOutput_Click(sender As Object, e As RoutedEventArgs) Handles IsOutput.Click
        If DT3 IsNot Nothing Then
            For I = 1 To DataPurview.Rows.Count
                DataPurview.Rows(I - 1).DataItem("批量导出") = IsOutput.IsChecked
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies IsInput's check state into 批量导入 for the visible rows only.
    ''' </summary>
    Private Sub IsInput_Click(sender As Object, e As RoutedEventArgs) Handles IsInput.Click
        If DT3 IsNot Nothing Then
            For I = 1 To DataPurview.Rows.Count
                DataPurview.Rows(I - 1).DataItem("批量导入") = IsInput.IsChecked
            Next
        End If
    End Sub
    '******************************************************************************************************
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        '----------------------------------------------------------------------------------------------------------------------------------------------------------------
        If DT3 Is Nothing OrElse DT4 Is Nothing Then Exit Sub
        ' The save is queued as one transaction batch. A delete of all rows for RID comes first,
        ' then one insert per checked user and per checked group. After a save, the stored rows
        ' for RID are exactly the checked rows from both tabs, whichever tab is visible.
        ClearCmdB()
        With CmdB
            ' In transaction mode the queued TransactionItems carry the statements, and CmdB's own
            ' CommandText is set to "A".
            .CommandText = "A"
            .CommandType = DbCommandType.Text
            .ExecuteType = DbExecuteType.Transaction
            '------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim LI As New TransactionItem
            ' The delete is added first, so the inserts below cannot collide with rows already
            ' saved for this RID.
            LI.CommandText = "DELETE FROM SYS_PURVIEW WHERE RID=@RID"
            LI.CommandType = DbCommandType.Text
            LI.Parameters.AddWithValue("@RID", RID)
            .Transaction.Add(LI)
            '----------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim ValueList = From Row As DataRow In DT3.Rows Where Row("选择") = True
            For I = 1 To ValueList.Count
                LI = New TransactionItem
                ' User rows are saved with TYPE 0, and UUID holds the user's UUID.
                LI.CommandText = "INSERT INTO SYS_PURVIEW(UUID,RID,REPORTADD,REPORTEDIT,REPORTDEL,REPORTVIEW,REPORTOUT,REPORTPRINT,BATCHEXPORT,BULKIMPORT,REPORTISLOCK,REPORTUNLOCK,TYPE) VALUES(@UUID,@RID,@REPORTADD,@REPORTEDIT,@REPORTDEL,@REPORTVIEW,@REPORTOUT,@REPORTPRINT,@BATCHEXPORT,@BULKIMPORT,@REPORTISLOCK,@REPORTUNLOCK,0)"
                LI.CommandType = DbCommandType.Text

                LI.Parameters.Clear()
                LI.Parameters.AddWithValue("@UUID", ValueList(I - 1)("UUID"))
                LI.Parameters.AddWithValue("@RID", RID)
                LI.Parameters.AddWithValue("@REPORTADD", ValueList(I - 1)("填报"))
                LI.Parameters.AddWithValue("@REPORTEDIT", ValueList(I - 1)("修改"))
                LI.Parameters.AddWithValue("@REPORTDEL", ValueList(I - 1)("删除"))
                LI.Parameters.AddWithValue("@REPORTVIEW", ValueList(I - 1)("查阅"))
                LI.Parameters.AddWithValue("@REPORTOUT", ValueList(I - 1)("导出"))
                LI.Parameters.AddWithValue("@REPORTPRINT", ValueList(I - 1)("打印"))
                LI.Parameters.AddWithValue("@BATCHEXPORT", ValueList(I - 1)("批量导出"))
                LI.Parameters.AddWithValue("@BULKIMPORT", ValueList(I - 1)("批量导入"))
                LI.Parameters.AddWithValue("@REPORTISLOCK", ValueList(I - 1)("手动加锁"))
                LI.Parameters.AddWithValue("@REPORTUNLOCK", ValueList(I - 1)("手动解锁"))

                CmdB.Transaction.Add(LI)
            Next

            ' Same filter over the group table. The groups are saved after the users in the same
            ' batch.
            Dim GroupValueList = From Row As DataRow In DT4.Rows Where Row("选择") = True
            For I = 1 To GroupValueList.Count
                LI = New TransactionItem
                ' Group rows are saved with TYPE 1, and UUID holds the group's UGID. LoadUserData
                ' relies on this when it matches DT1.UUID to DT4.UGID.
                LI.CommandText = "INSERT INTO SYS_PURVIEW(UUID,RID,REPORTADD,REPORTEDIT,REPORTDEL,REPORTVIEW,REPORTOUT,REPORTPRINT,BATCHEXPORT,BULKIMPORT,REPORTISLOCK,REPORTUNLOCK,TYPE) VALUES(@UUID,@RID,@REPORTADD,@REPORTEDIT,@REPORTDEL,@REPORTVIEW,@REPORTOUT,@REPORTPRINT,@BATCHEXPORT,@BULKIMPORT,@REPORTISLOCK,@REPORTUNLOCK,1)"
                LI.CommandType = DbCommandType.Text

                LI.Parameters.Clear()
                ' The group key goes into the UUID parameter, because SYS_PURVIEW has no separate
                ' group column in this statement.
                LI.Parameters.AddWithValue("@UUID", GroupValueList(I - 1)("UGID"))
                LI.Parameters.AddWithValue("@RID", RID)
                LI.Parameters.AddWithValue("@REPORTADD", GroupValueList(I - 1)("填报"))
                LI.Parameters.AddWithValue("@REPORTEDIT", GroupValueList(I - 1)("修改"))
                LI.Parameters.AddWithValue("@REPORTDEL", GroupValueList(I - 1)("删除"))
                LI.Parameters.AddWithValue("@REPORTVIEW", GroupValueList(I - 1)("查阅"))
                LI.Parameters.AddWithValue("@REPORTOUT", GroupValueList(I - 1)("导出"))
                LI.Parameters.AddWithValue("@REPORTPRINT", GroupValueList(I - 1)("打印"))
                LI.Parameters.AddWithValue("@BATCHEXPORT", GroupValueList(I - 1)("批量导出"))
                LI.Parameters.AddWithValue("@BULKIMPORT", GroupValueList(I - 1)("批量导入"))
                LI.Parameters.AddWithValue("@REPORTISLOCK", GroupValueList(I - 1)("手动加锁"))
                LI.Parameters.AddWithValue("@REPORTUNLOCK", GroupValueList(I - 1)("手动解锁"))

                CmdB.Transaction.Add(LI)
            Next

            Dim ER As DbCommandExecuteResult = CmdB.Execute
            If ER.ErrMsg = "" Then
                ' Tag = True tells whoever opened W that the permissions were saved. On an error
                ' the window stays open with the edits intact, so the user can retry.
                W.Tag = True
                W.Close()
            Else
                C1MessageBox.Show(ER.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End With
    End Sub
    '******************************************************************************************************
    Private Sub C_EDV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles C_EDV.SelectionChanged
        ' Applies one bulk setting to every visible row. Indexes 0–4 set 修改, 5–9 set 删除 and 10–14
        ' set 查阅, each to the level (index minus the group start). For example, index 12 sets 查阅
        ' to 12 − 10 = 2. Indexes 15 and 16 set 手动解锁 to True or False, and 17 and 18 do the same
        ' for 手动加锁.
        If DT3 IsNot Nothing Then
            '----------------------------------------------------------------------
            If C_EDV.SelectedIndex = 0 Then
                ' Index 0 sets 修改 to level 0 on every visible row.
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("修改") = 0
                Next
            ElseIf C_EDV.SelectedIndex = 1 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("修改") = 1
                Next
            ElseIf C_EDV.SelectedIndex = 2 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("修改") = 2
                Next
            ElseIf C_EDV.SelectedIndex = 3 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("修改") = 3
                Next
            ElseIf C_EDV.SelectedIndex = 4 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("修改") = 4
                Next
                '----------------------------------------------------------------------
            ElseIf C_EDV.SelectedIndex = 5 Then
                ' Index 5 starts the 删除 group, so 删除 is set to 5 − 5 = 0.
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("删除") = 0
                Next
            ElseIf C_EDV.SelectedIndex = 6 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("删除") = 1
                Next
            ElseIf C_EDV.SelectedIndex = 7 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("删除") = 2
                Next
            ElseIf C_EDV.SelectedIndex = 8 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("删除") = 3
                Next
            ElseIf C_EDV.SelectedIndex = 9 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("删除") = 4
                Next
                '----------------------------------------------------------------------
            ElseIf C_EDV.SelectedIndex = 10 Then
                ' Index 10 starts the 查阅 group, so 查阅 is set to 10 − 10 = 0.
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("查阅") = 0
                Next
            ElseIf C_EDV.SelectedIndex = 11 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("查阅") = 1
                Next
            ElseIf C_EDV.SelectedIndex = 12 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("查阅") = 2
                Next
            ElseIf C_EDV.SelectedIndex = 13 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("查阅") = 3
                Next
            ElseIf C_EDV.SelectedIndex = 14 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("查阅") = 4
                Next
                '----------------------------------------------------------------------
            ElseIf C_EDV.SelectedIndex = 15 Then
                ' Unlike the level columns, the lock columns are given Booleans rather than
                ' numbers.
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("手动解锁") = True
                Next
            ElseIf C_EDV.SelectedIndex = 16 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("手动解锁") = False
                Next
                '----------------------------------------------------------------------
            ElseIf C_EDV.SelectedIndex = 17 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("手动加锁") = True
                Next
            ElseIf C_EDV.SelectedIndex = 18 Then
                For I = 1 To DataPurview.Rows.Count
                    DataPurview.Rows(I - 1).DataItem("手动加锁") = False
                Next
            End If
        End If
    End Sub
    '******************************************************************************************************
    Private Sub CopyButton_Click(sender As Object, e As RoutedEventArgs) Handles CopyButton.Click
        ' A source template must be chosen first. With no selection, a warning is shown and
        ' nothing is changed.
        If TempList.SelectedIndex = -1 Then
            C1MessageBox.Show("没有选择需要复制权限的来源模板！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        Else
            ' The dialog reports its answer through the callback, which passes the result to
            ' CopyTemplatePurview. Only a Yes answer changes data there, so No and Cancel both
            ' leave things as they are.
            C1MessageBox.Show("复制来源模板所有权限将替换本模板的权限，是否继续？", MsgT1, C1MessageBoxButton.YesNoCancel, C1MessageBoxIcon.Question, Sub(result) CopyTemplatePurview(result))
        End If
    End Sub
    '******************************************************************************************************
    Private Sub CopyTemplatePurview(Type As Integer)


        ' The Integer answer is compared with the MessageBoxResult.Yes enum value. Any other
        ' answer returns without touching the database.
        If Type = MessageBoxResult.Yes Then
            '----------------------------------------------------------------------------------------------------------------------------------------------------------------

            ClearCmdB()
            With CmdB
                .CommandText = "A"
                .CommandType = DbCommandType.Text
                .ExecuteType = DbExecuteType.Transaction
                '------------------------------------------------------------------------------------------------------------------------------------------------------------
                Dim LI As New TransactionItem
                ' Clears this record's permissions before the copy, so afterwards it holds only
                ' the source template's rows and no mix of old and new.
                LI.CommandText = "DELETE FROM SYS_PURVIEW WHERE RID=@RID"
                LI.CommandType = DbCommandType.Text
                LI.Parameters.AddWithValue("@RID", RID)
                .Transaction.Add(LI)

                Dim LD As New TransactionItem
                ' The INSERT lists no target columns, so this SELECT list must match SYS_PURVIEW's
                ' physical column order exactly, including the placement of REPORTVIEW and
                ' CUSTOMVIEW. Each source row is duplicated with @RID put in place of the source
                ' RID, and TYPE is copied, so both user and group rows come across.
                LD.CommandText = "INSERT INTO SYS_PURVIEW SELECT UUID,@RID,REPORTADD,REPORTVIEW,REPORTEDIT,REPORTDEL,REPORTOUT,REPORTPRINT,BATCHEXPORT,BULKIMPORT,CUSTOMVIEW,REPORTISLOCK,REPORTUNLOCK,TYPE FROM SYS_PURVIEW WHERE RID=@SOURCERID"
                LD.CommandType = DbCommandType.Text
                LD.Parameters.AddWithValue("@RID", RID)
                ' The source RID comes from the Tag set when TempList was filled in LoadUserData.
                LD.Parameters.AddWithValue("@SOURCERID", TempList.SelectedItem.Tag.ToString)
                .Transaction.Add(LD)
                '------------------------------------------------------------------------------------------------------------------------------------------------------------
                Dim ER As DbCommandExecuteResult = CmdB.Execute
                If ER.ErrMsg = "" Then
                    ' Reloads from the database, so the grid shows the copied permissions. Any
                    ' unsaved edits in the grid are dropped.
                    LoadUserData()
                Else
                    C1MessageBox.Show(ER.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            End With
        End If
    End Sub
    '******************************************************************************************************
    Private Sub TabType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabType.SelectionChanged
        ' SelectionChanged can fire while the XAML is still being built, before DataPurview
        ' exists, so this check guards that early call.
        If DataPurview IsNot Nothing Then
            If TabType.SelectedIndex = 0 Then
                ' The grid's column positions are fixed: 2 is the name, 3 is the department or
                ' remark, and 4 to 6 are the user-only CUSTOMTEXT columns. The headers are renamed
                ' to suit the table being shown.
                DataPurview.Columns(2).Header = "用户姓名"
                DataPurview.Columns(3).Header = "所属部门"
                DataPurview.Columns(4).Visibility = Windows.Visibility.Visible
                DataPurview.Columns(5).Visibility = Windows.Visibility.Visible
                DataPurview.Columns(6).Visibility = Windows.Visibility.Visible
                ' Binds Rows directly here, while LoadUserData binds Rows.ToList. Either way the
                ' bulk handlers then act on the newly shown table.
                If DT3 IsNot Nothing Then DataPurview.ItemsSource = DT3.Rows
            Else
                DataPurview.Columns(2).Header = "用户组名称"
                DataPurview.Columns(3).Header = "备注"
                ' Group rows have no CUSTOMTEXT columns, so these grid columns are collapsed
                ' rather than left empty.
                DataPurview.Columns(4).Visibility = Windows.Visibility.Collapsed
                DataPurview.Columns(5).Visibility = Windows.Visibility.Collapsed
                DataPurview.Columns(6).Visibility = Windows.Visibility.Collapsed
                If DT4 IsNot Nothing Then DataPurview.ItemsSource = DT4.Rows
            End If
        End If
    End Sub
    '******************************************************************************************************
End Class
