' Manages auto-numbers for a report screen: it reserves released numbers from SYS_AGAINID, later
' deletes or unlocks them, and records the new maximum in SYS_AUTOID. It also moves the cell
' selection to the next editable field and keeps this screen's SYS_REPORT_LOCK row. Every method
' reuses the shared CmdB command, calling ClearCmdB before setting it up. AIDList and AgainList
' are read in step by index, so item i of each forms one AID/AGAINID pair.
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Controls
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports System.Data.Wpf.Sqlite
Imports C1.WPF.Wizard
Imports System.Windows.Controls.Primitives
Imports C1.WPF
Imports System.Windows.Printing
Imports System.Windows.Input

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Reserves up to RS unlocked numbers for AID. Type chooses the server-date scope: 0 means any
    ''' date, 1 the same year, 2 the same year and month, 3 the same day. The result is a
    ''' comma-separated string with a trailing comma, such as "5,7,". It is empty when no rows match
    ''' or the query fails.
    ''' </summary>
    Private Function GetAgainID(ByVal AID As String, ByVal Type As Integer, ByVal RS As Integer) As String
        Dim DataDate As Date = CType(GetServerDate(), Date)
        Dim AgainTemp As String = "" '临时存放AgainID
        Dim Date1 As String = ""
        Dim DBER As DbCommandExecuteResult
        If Type = 0 Then
            Date1 = ""
        ElseIf Type = 1 Then
            ' Each branch adds to the filter of the previous one. Year, month and day are
            ' two-digit values compared as quoted strings.
            Date1 = " AND '" & Year(DataDate).ToString & "'=YEAR(AGAINDATE)"
        ElseIf Type = 2 Then
            Date1 = " AND '" & Year(DataDate).ToString & "'=YEAR(AGAINDATE) AND '" & String.Format("{0:D2}", Month(DataDate)) & "'=MONTH(AGAINDATE)"
        ElseIf Type = 3 Then
            Date1 = " AND '" & Year(DataDate).ToString & "'=YEAR(AGAINDATE) AND '" & String.Format("{0:D2}", Month(DataDate)) & "'=MONTH(AGAINDATE) AND '" & String.Format("{0:D2}", Day(DataDate)) & "'=DAY(AGAINDATE)"
        End If

        ClearCmdB()
        CmdB.CommandText = "SELECT " & _
            "AGAINID AS AGAINID " & _
            "FROM SYS_AGAINID WHERE " & _
            "AID='" & Replace(AID, "'", "''") & "'" & _
           GetYMD(Date1) & " AND ISLOCK = '0' ORDER BY AGAINID LIMIT " & RS.ToString

        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        DBER = CmdB.Execute
        ' After a query error, the message is shown and the empty AgainTemp is returned without
        ' any update.
        If DBER.ErrMsg = "" Then
            For i As Integer = 1 To DBER.ReaderResult.Rows.Count
                If Not DBER.ReaderResult.Rows(i - 1)("AGAINID") Is Nothing Then
                    AgainTemp = AgainTemp & DBER.ReaderResult.Rows(i - 1)("AGAINID").ToString & ","
                End If
            Next

            ClearCmdB()
            ' The Replace turns "5,7," into IN ('5','7',''). The trailing comma adds an empty
            ' item. With no rows the list is just (''). Setting ISLOCK to '1' keeps these numbers
            ' out of later selects, which only take ISLOCK = '0'.
            CmdB.CommandText = "UPDATE SYS_AGAINID SET ISLOCK = '1' WHERE AID='" & Replace(AID, "'", "''") & "'" & " AND AGAINID IN ('" & Replace(AgainTemp, ",", "','") & "')"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Execute()
        Else
            C1.WPF.C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2043", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
        End If
        Return AgainTemp
    End Function

    ''' <summary>
    ''' Writes MaxID as IDMAX for the row whose NAME is N and stamps ENDDATE. Errors are shown as
    ''' E2046.
    ''' </summary>
    Private Sub SetAutoID(ByVal N As String, ByVal MaxID As Integer)
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_AUTOID SET IDMAX=" & MaxID.ToString & ",ENDDATE=" & GetDateTimeFormat() & " WHERE NAME='" & Replace(N, "'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim DBER As DbCommandExecuteResult = CmdB.Execute
        If Not DBER.ErrMsg = "" Then
            C1.WPF.C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2046", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Deletes every stored AID/AGAINID pair in one transaction.
    ''' </summary>
    Private Sub DelAgainID()
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction

        For i As Integer = 1 To AIDList.Count
            Dim TrItem As New TransactionItem()
            TrItem.CommandText = "DELETE FROM SYS_AGAINID WHERE AID='" & Replace(AIDList(i).ToString, "'", "''") & "' AND AGAINID='" & Replace(AgainList(i).ToString, "'", "''") & "'"
            TrItem.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(TrItem)
        Next

        ' The database is only called, and the lists only cleared, when there is at least one
        ' pair. The lists are cleared even when the transaction reports an error.
        If AIDList.Count > 0 Then
            Dim DBER As DbCommandExecuteResult = CmdB.Execute
            If Not DBER.ErrMsg = "" Then
                C1.WPF.C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2047", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            End If

            AIDList.Clear()
            AgainList.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Sets each stored pair back to ISLOCK '0' in one transaction, so the numbers can be reserved
    ''' again. Unlike DelAgainID, it leaves AIDList and AgainList unchanged.
    ''' </summary>
    Private Sub UnlockAgainID()
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction

        For i As Integer = 1 To AIDList.Count
            Dim TrItem As New TransactionItem()
            TrItem.CommandText = "UPDATE SYS_AGAINID SET ISLOCK='0' WHERE AID='" & Replace(AIDList(i).ToString, "'", "''") & "' AND AGAINID='" & Replace(AgainList(i).ToString, "'", "''") & "'"
            TrItem.CommandType = DbCommandType.Text
            CmdB.Transaction.Add(TrItem)
        Next

        If CmdB.Transaction.Count > 0 Then
            Dim DBER As DbCommandExecuteResult = CmdB.Execute
            If Not DBER.ErrMsg = "" Then
                C1.WPF.C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2048", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works only when IsEnterTab is set. It finds the cell that was just left, which is one column
    ''' left of NextRng for Tab or one row above it for Enter. It then moves to the next usable
    ''' field in SYS_TABLEFIELD order.
    ''' </summary>
    Private Sub MoveNextField(ByVal NextRng As IRange, ByVal e As System.Windows.Input.KeyEventArgs)
        ' 类似Enter, Tab键一样 当前为1个区域 即整行结束
        If IsEnterTab Then
            Dim TRng As IRange = Nothing

            If e.Key = Key.Tab Then
                TRng = NextRng.Offset(0, -1).MergeArea.Cells(0, 0)
            ElseIf e.Key = Key.Enter Then
                TRng = NextRng.Offset(-1, 0).MergeArea.Cells(0, 0)
            End If
            If Not TRng Is Nothing Then
                ' Only a cell whose merge area has a name can be matched to a FIELDNAME.
                If Not TRng.MergeArea.Name Is Nothing Then
                    Dim GetFieldName As String = TRng.MergeArea.Name.ToString
                    Dim RC As Integer = Ds.Tables("SYS_TABLEFIELD").Rows.Count
                    For i As Integer = 1 To RC
                        Dim TableFN As String = Ds.Tables("SYS_TABLEFIELD").Rows(i - 1)("FIELDNAME").ToString
                        If TableFN = GetFieldName Then
                            ' When the matched field is the last row, nothing is selected.
                            If Ds.Tables("SYS_TABLEFIELD").Rows.Count > i Then '最后一个字段就终止转移
                                ' Scans later fields in order. It picks the first whose range
                                ' exists, allows editing, has a visible column and starts below
                                ' row 0, then selects it and stops. For example, with fields A, B,
                                ' C, leaving A while B is hidden selects C. If no later field
                                ' qualifies, the selection is left as it is.
                                For j As Integer = 1 To Ds.Tables("SYS_TABLEFIELD").Rows.Count - i
                                    Dim NFN As String = Ds.Tables("SYS_TABLEFIELD").Rows(i + j - 1)("FIELDNAME").ToString
                                    If Not Range(NFN) Is Nothing Then
                                        If Range(NFN).AllowEdit And Not Range(NFN).EntireColumn.Hidden Then
                                            If Range(NFN).Cells(0, 0).Row > 0 Then
                                                Range(NFN).Cells(0, 0).Select()
                                                Return
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes this screen's record lock and stops the timer that refreshes it.
    ''' </summary>
    Private Sub UnLockRecord()
        ClearCmdB()
        CmdB.CommandText = "DELETE FROM SYS_REPORT_LOCK WHERE LID='" & Replace(LockID, "'", "''") & "';"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        Dim DBER As DbCommandExecuteResult = CmdB.Execute
        If Not DBER.ErrMsg = "" Then
            C1.WPF.C1MessageBox.Show(DBER.ErrMsg, MsgT3 & "E2104", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
        End If
        ' The guard lets this run when no timer exists. Setting it to Nothing prevents further
        ' LASTTIME refreshes for the deleted lock.
        If LockTimer IsNot Nothing Then LockTimer.Stop()
        LockTimer = Nothing
    End Sub

    ''' <summary>
    ''' Timer handler that keeps this lock row current by setting LASTTIME to the server's
    ''' GETDATE(). The execute result is not inspected.
    ''' </summary>
    Private Sub LockTimeTick(ByVal sender As Object, ByVal e As EventArgs)
        ClearCmdB()
        CmdB.CommandText = "UPDATE SYS_REPORT_LOCK SET LASTTIME=GETDATE() WHERE LID='" & Replace(LockID, "'", "''") & "'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.NonQuery
        CmdB.Execute()
    End Sub

End Class
