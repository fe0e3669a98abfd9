Imports System.Windows
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' 执行汇总公式
    ''' </summary>
    Private Function ExecHXFormula(index As Integer, T As Integer, E As Integer, ChangeAddress As String,
        FQ As IEnumerable(Of DataRow)) As Boolean
        Dim FNN As String = ""
        Try
            If E = 4 Then
                If ID = "" Then
                    If InsertData(False, False) = True Then

                    Else
                        Return False
                    End If
                Else
                    If UpdateData(False) = True Then
                    Else
                        Return False
                    End If
                End If
            End If

            FNN = FQ(index)("FORMULANAME")
            Dim ss As String = FQ(index)("FORMULACONTENT")
            '设置公式执行条件
            Dim ww As String = FQ(index)("FORMULAWHERE")
            ss = ReplaceWhere(ss, ChangeAddress)
            '将引用的字母列表给替换
            ss = Replace(ss, "[", "")
            ss = Replace(ss, "]", "")
            '删除表里面的改字符串
            ss = Replace(ss, "#删除报表ID", "''")
            ww = Replace(ww, "#删除报表ID", "''")
            '初始化当前节点编号
            ss = GetVar(ss, "#当前节点编号", "'" & WNID & "'", "")
            ss = GetVar(ss, "", "", AUID)
            ww = GetVar(ww, "", "", AUID)
            '将当前报表的状态给放入，
            If TYPE = 1 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add051") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add051") & "'", "")
            ElseIf TYPE = 2 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add052") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add052") & "'", "")
            ElseIf TYPE = 3 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add053") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add053") & "'", "")
            End If

            '保存数据到后台数据库
            ClearCmdB()
            Dim ch As String
            If ww = "" Then
                ch = ReplaceUpdate(ss) & " WHERE 1=1 " & ReplaceLink() & "='" & ID & "'"
            Else
                ch = ReplaceUpdate(ss) & " " & ReplaceUpdate(ww) & " " & ReplaceLink() & "='" & ID & "'"
            End If
            '开始执行
            If VerID = 2 And InStr(ch.ToUpper, "SYS_") Then
                Return True
            End If
            If SQLVerify(11, ch) Then
                C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If

            ch = UpdateAnalysis(ch)
            CmdB.CommandText = ch
            If Test And VerID = 3 Then
                DeBugText.Text = DeBugText.Text & "<<<<<<<<<<" & FNN & ">>>>>>>>>>" & Environment.NewLine & CmdB.CommandText & Environment.NewLine
            End If
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.CommandType = DbCommandType.Text
            Dim dt As DbCommandExecuteResult = CmdB.Execute
            If dt.ErrMsg = "" Then
            Else
                LoadPB.IsIndeterminate = False
                If InStr(dt.ErrMsg, "PRIMARY KEY") > 0 Then
                    dt.ErrMsg = Application.Current.Resources("C_Add056")

                    ChildErrorShow("E2037:" & FNN, dt.ErrMsg, "")
                Else
                    ChildErrorShow("E2036:" & FNN, dt.ErrMsg, ch)
                End If
                Return False
            End If
        Catch ex As Exception
            LoadPB.IsIndeterminate = False
            ChildErrorShow("E2035:" & FNN, ex.Message, "")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' 执行报表公式
    ''' </summary>
    Private Function ExecBCFormula(index As Integer, T As Integer, E As Integer, ChangeAddress As String,
        FQ As IEnumerable(Of DataRow)) As Boolean
        Dim FNN As String = ""
        Try
            FNN = FQ(index)("FORMULANAME")
            Dim ss As String = FQ(index)("FORMULACONTENT")
            '设置公式执行条件
            Dim ww As String = FQ(index)("FORMULAWHERE")
            ss = ReplaceWhere(ss, ChangeAddress)
            '将引用的字母列表给替换
            ss = Replace(ss, "[", "")
            ss = Replace(ss, "]", "")
            '将当前节点编号改成节点编号
            ss = GetVar(ss, "#当前节点编号", "'" & WNID & "'", "")
            ss = GetVar(ss, "", "", AUID)
            ww = GetVar(ww, "", "", AUID)
            '将当前报表的状态给放入，
            If TYPE = 1 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add051") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add051") & "'", "")
            ElseIf TYPE = 2 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add052") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add052") & "'", "")
            ElseIf TYPE = 3 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add053") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add053") & "'", "")
            End If

            '保存数据到后台数据库
            ClearCmdB()
            Dim ch As String
            If ww = "" Then
                ch = ReplaceUpdate(ss) & " Where 1=1 " & ReplaceLink() & "='" & ID & "'"
            Else
                ch = ReplaceUpdate(ss) & " " & ReplaceUpdate(ww) & " " & ReplaceLink() & "='" & ID & "'"
            End If
            If VerID = 2 And InStr(ch.ToUpper, "SYS_") Then
                Return True
            End If
            If SQLVerify(11, ch) Then
                C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If
            ch = InsertAnalysis(ch)
            CmdB.CommandText = ch
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.CommandType = DbCommandType.Text
            If Test And VerID = 3 Then
                DeBugText.Text = DeBugText.Text & "<<<<<<<<<<" & FNN & ">>>>>>>>>>" & Environment.NewLine & CmdB.CommandText & Environment.NewLine
            End If
            Dim dt As DbCommandExecuteResult = CmdB.Execute
            If dt.ErrMsg = "" Then
            Else
                LoadPB.IsIndeterminate = False
                If InStr(dt.ErrMsg, "PRIMARY KEY") > 0 Then
                    dt.ErrMsg = Application.Current.Resources("C_Add056")

                    ChildErrorShow("E2053:" & FNN, dt.ErrMsg, "")
                Else
                    ChildErrorShow("E2054:" & FNN, dt.ErrMsg, ch)
                End If
                Return False
            End If

        Catch ex As Exception
            LoadPB.IsIndeterminate = False
            ChildErrorShow("E2050:" & FNN, ex.Message, "")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' 执行先执行公式
    ''' </summary>
    Private Function ExecXZFormula(index As Integer, T As Integer, E As Integer, ChangeAddress As String,
        FQ As IEnumerable(Of DataRow)) As Boolean
        Dim FNN As String = ""
        Try
            FNN = FQ(index)("FORMULANAME")
            Dim ss As String = FQ(index)("FORMULACONTENT")
            '设置公式执行条件
            Dim ww As String = FQ(index)("FORMULAWHERE")
            ss = ReplaceWhere(ss, ChangeAddress)
            '将引用的字母列表给替换
            ss = Replace(ss, "[", "")
            ss = Replace(ss, "]", "")
            '将当前节点编号改成节点编号
            ss = GetVar(ss, "#当前节点编号", "'" & WNID & "'", "")
            ss = GetVar(ss, "", "", AUID)
            ww = GetVar(ww, "", "", AUID)
            '将当前报表的状态给放入，
            If TYPE = 1 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add051") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add051") & "'", "")
            ElseIf TYPE = 2 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add052") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add052") & "'", "")
            ElseIf TYPE = 3 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add053") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add053") & "'", "")
            End If

            '保存数据到后台数据库
            ClearCmdB()
            Dim ch As String
            If ww = "" Then
                ch = ReplaceUpdate(ss) & " Where 1=1 " & ReplaceLink() & "='" & ID & "'"
            Else
                ch = ReplaceUpdate(ss) & " " & ReplaceUpdate(ww) & " " & ReplaceLink() & "='" & ID & "'"
            End If
            If VerID = 2 AndAlso InStr(ch.ToUpper, "SYS_") <> 0 Then
                Return True
            End If
            If SQLVerify(11, ch) Then
                C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If
            ch = InsertAnalysis(ch)
            CmdB.CommandText = ch
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.CommandType = DbCommandType.Text
            If Test And VerID = 3 Then
                DeBugText.Text = DeBugText.Text & "<<<<<<<<<<" & FNN & ">>>>>>>>>>" & Environment.NewLine & CmdB.CommandText & Environment.NewLine
            End If
            Dim dt As DbCommandExecuteResult = CmdB.Execute
            If dt.ErrMsg = "" Then
            Else
                LoadPB.IsIndeterminate = False
                If InStr(dt.ErrMsg, "PRIMARY KEY") > 0 Then

                    dt.ErrMsg = Application.Current.Resources("C_Add056")

                    ChildErrorShow("E2055:" & FNN, dt.ErrMsg, "")
                Else
                    ChildErrorShow("E2056:" & FNN, dt.ErrMsg, ch)
                End If
                Return False
            End If

        Catch ex As Exception
            LoadPB.IsIndeterminate = False
            ChildErrorShow("E2057:" & FNN, ex.Message, "")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' 执行随表公式
    ''' </summary>
    Private Function ExecSCFormula(index As Integer, T As Integer, E As Integer, ChangeAddress As String,
        FQ As IEnumerable(Of DataRow)) As Boolean
        Dim FNN As String = ""
        Try
            FNN = FQ(index)("FORMULANAME")
            Dim ss As String = FQ(index)("FORMULACONTENT")
            '设置公式执行条件
            Dim ww As String = FQ(index)("FORMULAWHERE")
            ss = ReplaceWhere(ss, ChangeAddress)
            '将引用的字母列表给替换
            ss = Replace(ss, "[", "")
            ss = Replace(ss, "]", "")
            '删除表里面的改字符串
            ss = Replace(ss, "#删除报表ID", "''")
            ww = Replace(ww, "#删除报表ID", "''")
            '将当前节点编号改成节点编号
            ss = GetVar(ss, "#当前节点编号", "'" & WNID & "'", "")
            ss = GetVar(ss, "", "", AUID)
            ww = GetVar(ww, "", "", AUID)
            '将当前报表的状态给放入，
            If TYPE = 1 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add051") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add051") & "'", "")
            ElseIf TYPE = 2 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add052") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add052") & "'", "")
            ElseIf TYPE = 3 Then
                ss = GetVar(ss, "#当前报表状态", "'" & Application.Current.Resources("C_Add053") & "'", "")
                ww = GetVar(ww, "#当前报表状态", "'" & Application.Current.Resources("C_Add053") & "'", "")
            End If

            '保存数据到后台数据库
            ClearCmdB()
            Dim ch As String
            If ww = "" Then
                ch = ReplaceUpdate(ss) & " Where 1=1 " & ReplaceLink() & "='" & ID & "'"
            Else
                ch = ReplaceUpdate(ss) & " " & ReplaceUpdate(ww) & " " & ReplaceLink() & "='" & ID & "'"
            End If
            '开始执行
            If VerID = 2 And InStr(ch.ToUpper, "SYS_") Then
                Return True
            End If
            If SQLVerify(11, ch) Then
                C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Return False
            End If
            CmdB.CommandText = ch
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.CommandType = DbCommandType.Text
            If Test And VerID = 3 Then
                DeBugText.Text = DeBugText.Text & "<<<<<<<<<<" & FNN & ">>>>>>>>>>" & Environment.NewLine & CmdB.CommandText & Environment.NewLine
            End If
            Dim dt As DbCommandExecuteResult = CmdB.Execute
            If dt.ErrMsg = "" Then
            Else
                LoadPB.IsIndeterminate = False
                If InStr(dt.ErrMsg, "PRIMARY KEY") > 0 Then

                    dt.ErrMsg = Application.Current.Resources("C_Add056")

                    ChildErrorShow("E2058:" & FNN, dt.ErrMsg, "")
                Else
                    ChildErrorShow("E2059:" & FNN, dt.ErrMsg, ch)
                End If
                Return False
            End If

        Catch ex As Exception
            LoadPB.IsIndeterminate = False
            ChildErrorShow("E2060:" & FNN, ex.Message, "")
            Return False
        End Try
        Return True
    End Function
End Class
