' Confirmation callbacks for the BasicSys page. Each one receives the result of a prompt and acts
' only when it equals MessageBoxResult.Yes. They edit the group tree (SYS_GROUP), auto-number
' names (SYS_AUTOID), the SYS_AGAINID rows kept under an auto-number, and data-type keywords
' (SYS_DATATYPE). They all drive the shared command object CmdB the same way: ClearCmdB, set the
' SQL text, the command type, the execute type and the parameters, call Execute, and take an empty
' ErrMsg as success. Successful writes are followed by LoadTreeGroup, LoadGroup or LoadAgainID, or
' by an in-place grid edit, except the icon reset, which only asks the user to refresh; the two
' auto-number callbacks just check for duplicates and hand the write to NewAutoID or SaveAutoID.
Imports System.Threading.Thread
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class BasicSys
    Inherits Page

    ''' <summary>
    ''' Deletes the group selected in DataGroup, but only after two checks: no SYS_TEMPLATE row may
    ''' use it and no SYS_GROUP row may name it as parent. Each check warns and exits as soon as it
    ''' finds a row. The local PID actually holds the selected row's GID, and it serves both as the
    ''' GID being checked and as the parent value child groups would carry.
    ''' </summary>
    Private Sub DeleteGroupConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ' A row must be selected in DataGroup; this method has no Try, so reading from a
            ' missing selection throws.
            Dim PID As String = DataGroup.SelectedItem("GID").ToString
            ClearCmdB()
            CmdB.CommandText = "SELECT GID FROM SYS_TEMPLATE WHERE GID=@GID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@GID", PID)
            Dim RR As DbCommandExecuteResult = CmdB.Execute
            If RR.ErrMsg = "" Then
                If RR.ReaderResult.Rows.Count > 0 Then
                    C1MessageBox.Show("此分组存在模板不能删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' Child check: any group whose PID equals this GID sits directly below it, and
                ' deleting now would leave that row pointing at a missing parent.
                ClearCmdB()
                CmdB.CommandText = "SELECT PID FROM SYS_GROUP WHERE PID=@PID"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@PID", PID)
                RR = CmdB.Execute
                If RR.ErrMsg = "" Then
                    If RR.ReaderResult.Rows.Count > 0 Then
                        C1MessageBox.Show("此分组存在下级不能删除！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If

                    ' Both checks found nothing, so the group row itself is removed.
                    ClearCmdB()
                    CmdB.CommandText = "DELETE FROM SYS_GROUP WHERE GID=@GID"
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.NonQuery
                    CmdB.Parameters.Clear()
                    CmdB.Parameters.AddWithValue("@GID", PID)
                    RR = CmdB.Execute
                    If RR.ErrMsg = "" Then
                        UserLog("删除分组", PID)
                        LoadTreeGroup()
                        C1MessageBox.Show("删除分组完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                        ' LoadTreeGroup has rebuilt the tree; the group list is then reloaded for
                        ' whichever node is selected, keyed by that node's Tag, and the reload is
                        ' skipped when no node is selected.
                        If TreeGroup.SelectedItem Is Nothing Then Exit Sub
                        LoadGroup(CType(TreeGroup.SelectedItem, FrameworkElement).Tag)
                    Else
                        ' The error codes tell the stages apart: E1070 is a failed delete, E1071 a
                        ' failed child query and E1072 a failed template query.
                        C1MessageBox.Show(RR.ErrMsg, MsgT3 & "E1070", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    End If
                    ' The same RR is reused for all three commands, and its reader rows are
                    ' dropped as each nested stage unwinds.
                    RR.ReaderResult = Nothing
                Else
                    C1MessageBox.Show(RR.ErrMsg, MsgT3 & "E1071", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
                RR.ReaderResult = Nothing
            Else
                C1MessageBox.Show(RR.ErrMsg, MsgT3 & "E1072", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
            RR.ReaderResult = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes one icon into every SYS_GROUP row, because the UPDATE has no WHERE clause. When
    ''' GroupIco.Tag is empty, New Byte(0) {} stores a one-element array holding a single zero byte
    ''' rather than NULL. The tree is not reloaded, so the user is told to refresh.
    ''' </summary>
    Private Sub ResetGroupIcoConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            CmdB.CommandText = "UPDATE SYS_GROUP SET ICO=@ICO"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            If GroupIco.Tag Is Nothing Then
                CmdB.Parameters.AddWithValue("@ICO", New Byte(0) {})
            Else
                CmdB.Parameters.AddWithValue("@ICO", GroupIco.Tag)
            End If
            Dim R As DbCommandExecuteResult = CmdB.Execute
            If R.ErrMsg = "" Then
                C1MessageBox.Show("操作已经完成，刷新即可！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(R.ErrMsg, MsgT3 & "E1077", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the group whose GID is held in T_GroupNumber.Tag with every field of the form, after
    ''' making sure the chosen parent does not sit below it.
    ''' </summary>
    Private Sub SaveGroupConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ' The chosen parent must not lie below the edited group (T_GroupNumber.Tag), or the
            ' parent links would form a loop. T_GroupParent must have a selection, or
            ' SelectedItem.Tag throws.
            If GetXJFZ(T_GroupNumber.Tag) Then
                C1MessageBox.Show("选择的上级分组不能为本级的下级分组！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If

            ClearCmdB()
            CmdB.CommandText = "UPDATE SYS_GROUP SET `PID`=@PID,`GROUPNUMBER`=@GROUPNUMBER,`GROUPNAME`=@GROUPNAME,`REMARK`=@REMARK,`ISEXPANDED`=@ISEXPANDED," _
                & "`ISMODULE`=@ISMODULE,`ICO`=@ICO,`MAXID`=@MAXID WHERE GID=@GID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            ' Convert.ToString turns a Nothing Tag into an empty string instead of throwing.
            CmdB.Parameters.AddWithValue("@GID", Convert.ToString(T_GroupNumber.Tag))
            CmdB.Parameters.AddWithValue("@PID", T_GroupParent.SelectedItem.Tag)
            CmdB.Parameters.AddWithValue("@GROUPNUMBER", T_GroupNumber.Text)
            CmdB.Parameters.AddWithValue("@GROUPNAME", T_GroupName.Text)
            CmdB.Parameters.AddWithValue("@REMARK", T_GroupRemark.Text)
            CmdB.Parameters.AddWithValue("@MAXID", T_MaxNum.Value)
            CmdB.Parameters.AddWithValue("@ISEXPANDED", IsExpanded.IsChecked)
            CmdB.Parameters.AddWithValue("@ISMODULE", IsGModule.IsChecked)
            ' Unlike AddGroupConfirm and ResetGroupIcoConfirm, a missing icon is stored here as
            ' NULL.
            If GroupIco.Tag Is Nothing Then
                CmdB.Parameters.AddWithValue("@ICO", DBNull.Value)
            Else
                CmdB.Parameters.AddWithValue("@ICO", GroupIco.Tag)
            End If

            ' The name is captured before Execute because the success path clears T_GroupName
            ' before UserLog reads it.
            Dim GroupName As String = T_GroupName.Text
            Dim RR As DbCommandExecuteResult = CmdB.Execute
            If RR.ErrMsg = "" Then
                ' Clearing the Tag detaches the form from the edited group, so saving again
                ' without loading a group sends an empty GID.
                T_GroupNumber.Tag = ""
                T_GroupName.Text = ""
                T_GroupNumber.Text = ""
                T_GroupRemark.Text = ""
                ' When no tree node is selected, the method ends here: the form is already
                ' cleared, but nothing is logged, the tree is not reloaded and no success message
                ' appears.
                If TreeGroup.SelectedItem Is Nothing Then Exit Sub
                UserLog("修改分组", GroupName)
                LoadTreeGroup()
                C1MessageBox.Show("修改分组完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(RR.ErrMsg, MsgT3 & "E1079", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts a new group under the parent chosen in T_GroupParent. That control must have a
    ''' selection, because its Tag is read without a check.
    ''' </summary>
    Private Sub AddGroupConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            CmdB.CommandText = "INSERT INTO SYS_GROUP(GID,PID,GROUPNUMBER,GROUPNAME,REMARK,ISEXPANDED,ICO,MAXID,ISMODULE,ADDUID) " _
            & "VALUES(@GID,@PID,@GROUPNUMBER,@GROUPNAME,@REMARK,@ISEXPANDED,@ICO,@MAXNUM,@ISMODULE,@ADDUID)"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            ' Every new group gets a fresh GUID string as its GID; T_GroupNumber.Text is stored
            ' separately as GROUPNUMBER.
            CmdB.Parameters.AddWithValue("@GID", System.Guid.NewGuid.ToString)
            CmdB.Parameters.AddWithValue("@PID", T_GroupParent.SelectedItem.Tag)
            CmdB.Parameters.AddWithValue("@GROUPNUMBER", T_GroupNumber.Text)
            CmdB.Parameters.AddWithValue("@GROUPNAME", T_GroupName.Text)
            CmdB.Parameters.AddWithValue("@REMARK", T_GroupRemark.Text)
            ' The @MAXNUM parameter fills the MAXID column named in the INSERT list.
            CmdB.Parameters.AddWithValue("@MAXNUM", T_MaxNum.Value)
            CmdB.Parameters.AddWithValue("@ADDUID", UUID)
            CmdB.Parameters.AddWithValue("@ISEXPANDED", IsExpanded.IsChecked)
            CmdB.Parameters.AddWithValue("@ISMODULE", IsGModule.IsChecked)
            ' A missing icon is stored as a one-element zero byte array, the same as in
            ' ResetGroupIcoConfirm.
            If GroupIco.Tag Is Nothing Then
                CmdB.Parameters.AddWithValue("@ICO", New Byte(0) {})
            Else
                CmdB.Parameters.AddWithValue("@ICO", GroupIco.Tag)
            End If

            Dim GroupName As String = T_GroupName.Text
            Dim R As DbCommandExecuteResult = CmdB.Execute
            If R.ErrMsg = "" Then
                T_GroupName.Text = ""
                T_GroupNumber.Text = ""
                T_GroupRemark.Text = ""
                ' On success the parent text and the maximum number are reset as well, so the form
                ' is ready for another new group.
                T_GroupParent.Text = ""
                T_MaxNum.Value = 0
                UserLog("添加分组", GroupName)
                LoadTreeGroup()
                C1MessageBox.Show("添加分组完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Else
                C1MessageBox.Show(R.ErrMsg, MsgT3 & "E1081", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rejects a new auto-number whose name already appears in SYS_AUTOID, matched on
    ''' T_IDName.Text, and calls NewAutoID only when no row matches. Because the Try wraps the whole
    ''' body, exceptions from NewAutoID are also caught and shown as E1050, while E1049 reports a
    ''' failed lookup.
    ''' </summary>
    Private Sub NewAutoIDConfirm(ByVal Type As Integer)
        Try
            If Type = MessageBoxResult.Yes Then
                ClearCmdB()
                CmdB.CommandText = "SELECT * FROM SYS_AUTOID WHERE NAME=@NAME"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@NAME", T_IDName.Text)
                Dim R As DbCommandExecuteResult = CmdB.Execute
                If R.ErrMsg = "" Then
                    If R.ReaderResult.Rows.Count > 0 Then
                        C1MessageBox.Show("自动编号名称已经存在，自动编号名称不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    NewAutoID()
                Else
                    C1MessageBox.Show(R.ErrMsg, MsgT3 & "E1049", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E1050", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub SaveAutoIDConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            Try
                ClearCmdB()
                CmdB.CommandText = "SELECT * FROM SYS_AUTOID WHERE NAME=@NAME And AID<>@AID"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@NAME", T_IDName.Text)
                CmdB.Parameters.AddWithValue("@AID", Convert.ToString(T_IDName.Tag))
                Dim R As DbCommandExecuteResult = CmdB.Execute
                If R.ErrMsg = "" Then
                    If R.ReaderResult.Rows.Count > 0 Then
                        C1MessageBox.Show("自动编号名称已经存在，自动编号名称不能重复！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    SaveAutoID()
                Else
                    C1MessageBox.Show(R.ErrMsg, MsgT3 & "E1051", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3 & "E1052", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets ISLOCK to '0' on every SYS_AGAINID row under the auto-number whose AID is in
    ''' T_IDName.Tag, then reloads that list. There is no Try and the Tag is read with ToString, so
    ''' the Tag must be set before this runs; a failed update shows MsgT3 without an error code.
    ''' </summary>
    Private Sub UnlockAllAgainIDConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.CommandText = "UPDATE SYS_AGAINID SET ISLOCK='0' WHERE AID=@AID"
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@AID", T_IDName.Tag.ToString)
            Dim R As DbCommandExecuteResult = CmdB.Execute
            If R.ErrMsg = "" Then
                LoadAgainID(T_IDName.Tag.ToString)
            Else
                C1MessageBox.Show(R.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes every SYS_AGAINID row for the current AID, not just the selected one, under the same
    ''' Tag precondition as the bulk unlock.
    ''' </summary>
    Private Sub DeleteAllAgainIDConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.CommandText = "DELETE FROM SYS_AGAINID WHERE AID=@AID"
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@AID", T_IDName.Tag.ToString)
            Dim R As DbCommandExecuteResult = CmdB.Execute
            If R.ErrMsg = "" Then
                LoadAgainID(T_IDName.Tag.ToString)
            Else
                C1MessageBox.Show(R.ErrMsg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes only the row selected in DataAgain, matched by its AGAINID. A missing selection
    ''' throws inside the Try and is reported as E1060.
    ''' </summary>
    Private Sub DeleteAgainIDConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            Try
                ClearCmdB()
                CmdB.CommandText = "DELETE FROM SYS_AGAINID WHERE AGAINID=@AGAINID"
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@AGAINID", DataAgain.SelectedItem.Item("AGAINID").ToString)
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.NonQuery
                Dim R As DbCommandExecuteResult = CmdB.Execute
                If R.ErrMsg = "" Then
                    ' The reload rebuilds DataAgain from the database, so the deleted row
                    ' disappears from the grid.
                    LoadAgainID(T_IDName.Tag)
                Else
                    C1MessageBox.Show(R.ErrMsg, MsgT3 & "E1059", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3 & "E1060", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Unlocks only the row selected in DataAgain. VerID picks the literal: a value of 1 writes
    ''' FALSE, and any other value writes the string '0'.
    ''' </summary>
    Private Sub UnlockAgainIDConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            Try
                ClearCmdB()
                If VerID = 1 Then
                    'mysql数据库状态不同，默认为布尔型数据
                    CmdB.CommandText = "UPDATE SYS_AGAINID SET ISLOCK=FALSE WHERE AGAINID=@AGAINID"
                Else
                    CmdB.CommandText = "UPDATE SYS_AGAINID SET ISLOCK='0' WHERE AGAINID=@AGAINID"
                End If
                CmdB.Parameters.Clear()
                CmdB.Parameters.AddWithValue("@AGAINID", DataAgain.SelectedItem.Item("AGAINID").ToString)
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.NonQuery
                Dim R As DbCommandExecuteResult = CmdB.Execute
                If R.ErrMsg = "" Then
                    LoadAgainID(T_IDName.Tag)
                Else
                    C1MessageBox.Show(R.ErrMsg, MsgT3 & "E1061", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                End If
            Catch ex As Exception
                C1MessageBox.Show(ex.Message, MsgT3 & "E1062", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Saves the data-type name and keyword for the SYS_DATATYPE row whose ID is in
    ''' T_DataTypeName.Tag; that Tag must be set, since ToString is called on it outside any Try.
    ''' </summary>
    Private Sub SaveDataTypeConfirm(ByVal Type As Integer)
        If Type = MessageBoxResult.Yes Then
            ClearCmdB()
            CmdB.CommandText = "UPDATE SYS_DATATYPE SET DATATYPE=@DATATYPE,KEYWORD=@KEYWORD WHERE ID=@ID"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.Clear()
            CmdB.Parameters.AddWithValue("@DATATYPE", T_DataTypeName.Text)
            CmdB.Parameters.AddWithValue("@KEYWORD", T_KeyWord.Text)
            CmdB.Parameters.AddWithValue("@ID", T_DataTypeName.Tag.ToString)
            Dim R As DbCommandExecuteResult = CmdB.Execute
            If R.ErrMsg = "" Then
                C1MessageBox.Show("修改匹配关键字完成！", MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
                UserLog("修改数据类型", T_DataTypeName.Text)
                ' Instead of reloading, the code overwrites the KEYWORD cell of the selected grid
                ' row with the saved text. The DATATYPE cell keeps its old value, and nothing is
                ' patched if the selection was lost.
                If DataDataType.SelectedItem Is Nothing Then Exit Sub
                DataDataType.SelectedItem.Item("KEYWORD") = T_KeyWord.Text
            Else
                C1MessageBox.Show(R.ErrMsg, MsgT3 & "E1036", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            End If
        End If
    End Sub

End Class
