Imports C1.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Media.Animation
Imports System.Web
Imports System.Data.Wpf
Imports System.Data.Wpf.Sqlite
Imports Newtonsoft.Json
Imports System.Math
Imports C1.WPF.DataGrid
Imports System.Drawing
Imports System.Printing

Partial Public Class Report
    Inherits Page

#Region "数据删除"

    '删除数据
    Private Sub DelData(RID As String, ID As String, Count As Integer, TN As String, Dvl As IList)
        Try
            Dim G As SCDataView = CType(GridQY.Children(0), SCDataView), tp As String = ""
            '取删除行的锁
            If Count > 1 AndAlso (G.DataView.Columns.Contains("[锁]") Or G.DataView.Columns.Contains("[LOCK]")) Then
                If G.DataView.Columns.Contains("[锁]") AndAlso GetLock(ID, 0, G.DataView) = "" Then Return
                If G.DataView.Columns.Contains("[LOCK]") AndAlso GetLock(ID, 1, G.DataView) = "" Then Return
            End If
            For i As Integer = 1 To Count
                If Count = 1 Then
                    If Dvl(0).Item("CDID") Is Nothing Then
                        C1MessageBox.Show(Application.Current.Resources("C_Report050"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Return
                    End If
                    If DelPur = 1 And Dvl(0).Item("CDID").ToString <> UserDeptID Then
                        C1MessageBox.Show(Application.Current.Resources("C_Report051"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Return
                    End If
                    If DelPur = 2 And InStr(LowerDeptID, Dvl(0).Item("CDID").ToString) = 0 And UserDeptID <> "91c8f637-37a4-4117-992a-d5c425418cd8" Then
                        C1MessageBox.Show(Application.Current.Resources("C_Report051"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Return
                    End If
                    If DelPur = 3 And Dvl(0).Item("CUID").ToString <> UUID Then
                        C1MessageBox.Show(Application.Current.Resources("C_Report051"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Return
                    End If
                    If G.DataView.Columns.Contains("[锁]") Or G.DataView.Columns.Contains("[LOCK]") Then
                        If G.DataView.Columns.Contains("[锁]") Then
                            tp = GetLock(ID, 0, Nothing)
                            If tp <> "" Then
                                If tp = "锁定" Then
                                    If LockMsg = "" Then C1MessageBox.Show(Application.Current.Resources("C_Report052"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) Else C1MessageBox.Show(LockMsg, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                    Return
                                End If
                            End If
                        End If
                        If G.DataView.Columns.Contains("[LOCK]") Then
                            tp = GetLock(ID, 1, Nothing)
                            If tp <> "" Then
                                If tp = "True" Then
                                    If LockMsg = "" Then C1MessageBox.Show(Application.Current.Resources("C_Report052"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) Else C1MessageBox.Show(LockMsg, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                    Return
                                End If
                            End If
                        End If
                    End If
                    If Dvl(0).Item("WFID") IsNot Nothing AndAlso Dvl(0).Item("WFID") <> "" Then
                        If Ds.Tables("SYS_FLOWDETAIL").Rows.Count > 0 Then
                            Dim Rs = From row In Ds.Tables("SYS_FLOWDETAIL").Rows Where row("RRID") = Dvl(0)("ID")
                            If Rs.Count > 0 AndAlso Rs(0)("NT") <> 0 And UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then
                                C1MessageBox.Show(Application.Current.Resources("C_Report053"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Return
                            End If
                        End If
                    End If
                    If Ds.Tables("SYS_FORMULA_AUTO").Rows.Count > 0 AndAlso Not ExecAgain(RID, ID) Then Return
                    If Ds.Tables("SYS_FORMULA").Rows.Count > 0 AndAlso Not ExecDelFormula(RID, ID) Then Return
                Else
                    Dim IsB As Boolean = False
                    If G.DataView.Columns.Contains("[锁]") Or G.DataView.Columns.Contains("[LOCK]") Then
                        If G.DataView.Columns.Contains("[锁]") AndAlso Dvl(i - 1).Item("锁") IsNot Nothing AndAlso Dvl(i - 1).Item("锁").ToString = "锁定" Then
                            IsB = True '判断锁定的
                            ID = Replace(ID, ",'" + Dvl(i - 1).Item("ID") + "'", "")
                        End If
                        If G.DataView.Columns.Contains("[LOCK]") AndAlso Dvl(i - 1).Item("LOCK") IsNot Nothing AndAlso Dvl(i - 1).Item("LOCK").ToString = "True" Then
                            IsB = True '判断锁定的
                            ID = Replace(ID, ",'" + Dvl(i - 1).Item("ID") + "'", "")
                        End If
                    End If
                    If Dvl(i - 1).Item("WFID") IsNot Nothing AndAlso Dvl(i - 1).Item("WFID") <> "" Then
                        If Ds.Tables("SYS_FLOWDETAIL").Rows.Count > 0 Then
                            Dim RowID = Dvl(i - 1).Item("ID")
                            Dim Rs = From row In Ds.Tables("SYS_FLOWDETAIL").Rows Where row("RRID") = RowID
                            If Rs.Count > 0 AndAlso Rs(0)("NT") <> 0 And UUID <> "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then IsB = True
                        End If
                    End If
                    If DelPur = 0 And IsB = False Then
                        If Ds.Tables("SYS_FORMULA_AUTO").Rows.Count > 0 AndAlso Not ExecAgain(RID, Dvl(i - 1).Item("ID").ToString) Then Return
                        If Ds.Tables("SYS_FORMULA").Rows.Count > 0 AndAlso Not ExecDelFormula(RID, "'" + Dvl(i - 1).Item("ID") + "'") Then Return
                    ElseIf DelPur = 1 And Dvl(i - 1).Item("CDID").ToString = UserDeptID And IsB = False Then
                        If Ds.Tables("SYS_FORMULA_AUTO").Rows.Count > 0 AndAlso Not ExecAgain(RID, Dvl(i - 1).Item("ID")) Then Return
                        If Ds.Tables("SYS_FORMULA").Rows.Count > 0 AndAlso Not ExecDelFormula(RID, "'" + Dvl(i - 1).Item("ID") + "'") Then Return
                    ElseIf DelPur = 2 And (InStr(LowerDeptID, Dvl(i - 1).Item("CDID").ToString) > 0 Or UserDeptID = "91c8f637-37a4-4117-992a-d5c425418cd8") And IsB = False Then
                        If Ds.Tables("SYS_FORMULA_AUTO").Rows.Count > 0 AndAlso Not ExecAgain(RID, Dvl(i - 1).Item("ID").ToString) Then Return
                        If Ds.Tables("SYS_FORMULA").Rows.Count > 0 AndAlso Not ExecDelFormula(RID, "'" + Dvl(i - 1).Item("ID") + "'") Then Return
                    ElseIf DelPur = 3 And Dvl(i - 1).Item("CUID").ToString = UUID And IsB = False Then
                        If Ds.Tables("SYS_FORMULA_AUTO").Rows.Count > 0 AndAlso Not ExecAgain(RID, Dvl(i - 1).Item("ID").ToString) Then Return
                        If Ds.Tables("SYS_FORMULA").Rows.Count > 0 AndAlso Not ExecDelFormula(RID, "'" + Dvl(i - 1).Item("ID") + "'") Then Return
                    Else
                        ID = Replace(ID, ",'" + Dvl(i - 1).Item("ID") + "'", "")
                    End If
                End If
            Next
            If ID = "'A'" Then
                C1MessageBox.Show(Application.Current.Resources("C_Report140"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Exit Sub
            End If
            ClearCmdB()
            CmdB.CommandText = "A" : CmdB.CommandType = DbCommandType.Text : CmdB.ExecuteType = DbExecuteType.Transaction : Dim Item As New TransactionItem
            Item.CommandText = "DELETE FROM SYS_FLOWDETAIL WHERE RRID IN(" + ID + ")" : Item.CommandType = DbCommandType.Text : CmdB.Transaction.Add(Item)
            For i As Integer = 1 To Ds.Tables("SYS_TABLE").Rows.Count
                Item = New TransactionItem()
                Item.CommandText = "DELETE FROM " + Ds.Tables("SYS_TABLE").Rows(i - 1)("TABLENAME").ToString() + " WHERE ID IN(" + ID + ")" : Item.CommandType = DbCommandType.Text : CmdB.Transaction.Add(Item)
            Next
            Dim Result As DbCommandExecuteResult = CmdB.Execute()
            If Result.ErrMsg <> "" Then
                C1MessageBox.Show(Result.ErrMsg, MsgT3 + "E3017", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Exit Sub
            Else
                UserLog(Application.Current.Resources("C_Add098"), TN + "(" + Replace(ID, "'A',", "") + ")")
                If Not BuildingSQLView(RID, "", "") Then Return
                C1MessageBox.Show(Application.Current.Resources("C_Report054"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E3040", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
        End Try
    End Sub

    '执行有单号变量的自动执行公式-删除
    Private Function ExecAgain(RID As String, ID As String) As Boolean
        Try
            With Ds.Tables("SYS_FORMULA_AUTO")
                For i As Integer = 1 To .Rows.Count
                    Dim Str As String = (.Rows(i - 1)("FORMULACONTENT")).ToString
                    Str = ReplaceValue(RID, Str)
                    Str = Replace(Str, "[", "") : Str = Replace(Str, "]", "") : Str = Replace(Str, "本报表.", "")
                    ClearCmdB()
                    CmdB.CommandText = GetVar(Str, "", "", "") + " WHERE 1=1"
                    CmdB.ExecuteType = DbExecuteType.Reader : CmdB.CommandType = DbCommandType.Text
                    Dim Result As DbCommandExecuteResult = CmdB.Execute()
                    If Result.ErrMsg = "" Then
                        Dim T = Result.ReaderResult
                        Result.ReaderResult = Nothing : GC.Collect() 'Reader用完后要关掉
                        For k As Integer = 1 To T.Columns.Count
                            If InStr(T.Columns(k - 1).ColumnName, "xAN") > 0 Or InStr(T.Columns(k - 1).ColumnName, "xAL") > 0 Then
                                Dim StrA As String() = Split(T.Columns(k - 1).ColumnName, "x") : Dim XA As String = StrA(0)
                                If T.Rows.Count > 0 Then
                                    Dim TableName As String, TheAutoID As String, TheDataTypeID As Integer
                                    Dim TheName As String = (T.Rows(0)(k - 1)).ToString
                                    ClearCmdB()
                                    CmdB.CommandText = "SELECT AID FROM SYS_AUTOID WHERE NAME='" + Replace(TheName, "'", "''") + "' AND ISAGAIN='1'"
                                    CmdB.ExecuteType = DbExecuteType.Reader : CmdB.CommandType = DbCommandType.Text
                                    Dim Result1 As DbCommandExecuteResult = CmdB.Execute()
                                    If Result1.ErrMsg = "" Then
                                        If Result1.ReaderResult.Rows.Count > 0 Then
                                            TheAutoID = (Result1.ReaderResult.Rows(0)("AID")).ToString
                                            Dim Rs = From row In Ds.Tables("SYS_TABLEFIELD").Rows Where InStr(row("NICKNAME"), XA) > 0 And row("RID") = RID
                                            If Rs.Count > 0 Then
                                                TableName = (Rs(0)("TABLENAME")).ToString
                                                TheDataTypeID = Rs(0)("DATATYPEID")
                                                If InStr(ID, "'A'") = 0 AndAlso Not ID.StartsWith("'") Then ID = "'" + ID + "'"
                                                If TheDataTypeID = 0 Or TheDataTypeID = 1 Or TheDataTypeID = 2 Or TheDataTypeID = 3 Or TheDataTypeID = 5 Then
                                                    ClearCmdB()
                                                    If TheDataTypeID = 1 Or TheDataTypeID = 2 Then
                                                        CmdB.CommandText = "INSERT INTO SYS_AGAINID(AID,AGAINID,AGAINDATE,ISLOCK) SELECT '" + TheAutoID + "'," + XA + "," + GetDateFormat() + ",'0' FROM " + TableName + " WHERE ID IN (" + ID + ") AND " + XA + " IS NOT NULL"
                                                    Else
                                                        CmdB.CommandText = "INSERT INTO SYS_AGAINID(AID,AGAINID,AGAINDATE,ISLOCK) SELECT '" + TheAutoID + "'," + XA + "," + GetDateFormat() + ",'0' FROM " + TableName + " WHERE ID IN (" + ID + ") AND " + XA + "<>''"
                                                    End If
                                                    CmdB.ExecuteType = DbExecuteType.NonQuery : CmdB.CommandType = DbCommandType.Text
                                                    Dim Result2 As DbCommandExecuteResult = CmdB.Execute()
                                                    If Result2.ErrMsg <> "" Then
                                                        C1MessageBox.Show(Result2.ErrMsg, MsgT3 + "E3021", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Return False
                                                    Else : Result2.ReaderResult = Nothing : End If
                                                End If
                                                GC.Collect() 'Reader用完后要关掉
                                            End If
                                        End If
                                    Else
                                        C1MessageBox.Show(Result1.ErrMsg, MsgT3 + "E3020", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Return False
                                    End If
                                    Result1.ReaderResult = Nothing : GC.Collect() 'Reader用完后要关掉
                                End If
                            End If
                        Next k
                    Else
                        C1MessageBox.Show(Result.ErrMsg, MsgT3 + "E3019", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Return False
                    End If
                Next i
            End With
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 + "E2062", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Return False
        End Try
        Return True
    End Function

    '执行删除公式
    ''' <summary>
    ''' Runs the template's delete formulas (SYS_FORMULA with EXECDEL, read by PT_OKButton_Click) for
    ''' the records ID, a quoted list: #删除报表ID stands for it (the form, deleting nothing, puts '').
    ''' False, with the message shown, at the first formula that is refused or fails.
    ''' </summary>
    Private Function ExecDelFormula(RID As String, ID As String) As Boolean
        For Each F As DataRow In Ds.Tables("SYS_FORMULA").Rows
            Dim Str As String = ReplaceValue(RID, F("FORMULACONTENT").ToString) & " " & ReplaceValue(RID, F("FORMULAWHERE").ToString)
            Str = Replace(Str, "[", "") : Str = Replace(Str, "]", "") : Str = Replace(Str, "本报表.", "")
            Str = GetVar(Replace(Str, "#删除报表ID", ID), "", "", "")
            If SQLVerify(11, Str) Then
                C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Return False
            End If
            ClearCmdB()
            CmdB.CommandText = Str
            CmdB.ExecuteType = DbExecuteType.NonQuery : CmdB.CommandType = DbCommandType.Text
            Dim Result As DbCommandExecuteResult = CmdB.Execute()
            If Result.ErrMsg <> "" Then
                C1MessageBox.Show(F("FORMULANAME") & vbCrLf & Result.ErrMsg, MsgT3 + "E3015", C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' A formula's references to this template's own fields as the list can take them: 本报表.[表].[字段]x
    ''' and 本报表.表.字段x become 字段x (the auto-number columns ExecAgain reads), for the fields of RID
    ''' in SYS_TABLEFIELD.
    ''' </summary>
    Private Function ReplaceValue(RID As String, Str As String) As String
        For Each R As DataRow In Ds.Tables("SYS_TABLEFIELD").Rows
            If R("RID").ToString = RID Then
                Str = Replace(Str, "本报表.[" & R("TABLENAME") & "].[" & R("FIELDNAME") & "]x", R("FIELDNAME") & "x")
                Str = Replace(Str, "本报表." & R("TABLENAME") & "." & R("FIELDNAME") & "x", R("FIELDNAME") & "x")
            End If
        Next
        Return Str
    End Function

#End Region

End Class
