Imports WelviTo.KBModule
Imports C1.WPF
Imports C1.WPF.Input
Imports C1.WPF.DataGrid
Imports WF = System.Windows.Forms
Imports C1.WPF.Extended
Imports C1.WPF.DateTimeEditors
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Wpf
Imports System.Windows.Controls.Primitives
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Windows.Controls

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

    Private Function ExecCDFormula(ByVal index As Integer, ByVal T As Integer, ByVal E As Integer, ByVal ChangeAddress As String, ByVal FQ As IEnumerable(Of DataRow)) As Boolean

        Dim FN As String = ""
        Try
            FN = FQ(index)("FORMULANAME")
            Dim Formula As String = FQ(index)("FORMULACONTENT")
            Dim FW As String = FQ(index)("FORMULAWHERE")
            Dim IsDistinct As Boolean = FQ(index)("ISDISTINCT")
            Dim IsPro As Boolean = FQ(index)("ISPROCEDURE")
            Dim VC, VM As String
            Dim VN As Boolean
            VC = FQ(index)("VC")
            VM = FQ(index)("VM")
            VN = FQ(index)("VN")
            Formula = Replace(Formula, "[", "")
            Formula = Replace(Formula, "]", "")
            '替换当前节点编号
            Formula = GetVar(Formula, "#当前节点编号", "'" & WNID & "'", "")
            Formula = GetVar(Formula, "#当前日期时间", "'" & GetServerTime() & "'", "")
            Formula = GetVar(Formula, "#当前日期", "'" & GetServerDate() & "'", "")
            Formula = GetVar(Formula, "#唯一编号", "'" & Guid.NewGuid().ToString() & "'", "")
            '获取变量
            Formula = GetVar(Formula, "", "", AUID)
            FW = GetVar(FW, "", "", AUID)
            If TYPE = 1 Then
                Formula = GetVar(Formula, "#当前报表状态", "'" & Application.Current.Resources("C_Add051").ToString() & "'", "")
                FW = GetVar(FW, "#当前报表状态", "'" & Application.Current.Resources("C_Add051").ToString() & "'", "")
            ElseIf TYPE = 2 Then
                Formula = GetVar(Formula, "#当前报表状态", "'" & Application.Current.Resources("C_Add052").ToString() & "'", "")
                FW = GetVar(FW, "#当前报表状态", "'" & Application.Current.Resources("C_Add052").ToString() & "'", "")
            ElseIf TYPE = 3 Then
                Formula = GetVar(Formula, "#当前报表状态", "'" & Application.Current.Resources("C_Add053").ToString() & "'", "")
                FW = GetVar(FW, "#当前报表状态", "'" & Application.Current.Resources("C_Add053").ToString() & "'", "")
            End If

            If SQLVerify(11, Formula) Then
                C1MessageBox.Show(Application.Current.Resources("C_Dict028").ToString, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Alert)
                Return False
            End If

            Dim Formula1(), Formula2(), FormulaP() As String
            Dim HT, TN As String
            Dim SQLTC, SelectStr As String
            SQLTC = ""
            SelectStr = ""
            '获取名称
            Formula1 = Split(Formula, "|")
            If Formula1.Length = 2 Then
                FormulaP = Split(Formula1(1), ",")
                SelectStr = Replace(Formula1(0), "Transfer ", "")
                SelectStr = Replace(SelectStr, "[", "")
                SelectStr = Replace(SelectStr, "]", "")
                '得到RID
                SQL = "SELECT SYS_TEMPLATE.RID,SYS_TEMPLATE.TEMPLATENAME FROM SYS_TEMPLATE INNER JOIN SYS_TABLE ON SYS_TEMPLATE.RID = SYS_TABLE.RID WHERE TABLENAME='" & Replace(SelectStr, "'", "''") & "'"
                ClearCmdB()
                CmdB.CommandText = SQL
                CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
                CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
                Dim Result As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
                If Result.ErrMsg = "" Then
                    If Result.ReaderResult.Rows.Count > 0 Then
                        HT = Result.ReaderResult.Rows(0)(0).ToString
                        TN = Result.ReaderResult.Rows(0)(1).ToString
                        Result.ReaderResult = Nothing

                        If IsDistinct Then
                            ClearCmdB()
                            CmdB.CommandText = "SELECT PID FROM SYS_PURVIEW WHERE ((UUID='" & Replace(UUID, "'", "''") & "' AND REPORTADD='1') OR (UUID IN(SELECT UGID FROM SYS_USERS_LINK WHERE UUID='" & Replace(UUID, "'", "''") & "') AND REPORTADD='1' )) AND RID='" & Replace(HT, "'", "''") & "'"
                            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
                            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
                            Dim Result1 As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
                            If Result1.ErrMsg = "" Then
                                If Result1.ReaderResult.Rows.Count = 0 Then
                                    C1MessageBox.Show(Application.Current.Resources("C_Add054").ToString, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Alert)
                                    Return False
                                End If
                            End If
                        End If

                        If IsPro Then
                            ExcelView.GetLock()
                            Shape.TopLeftCell.Select()
                            ExcelView.ReleaseLock()
                        End If

                        If VerID = 3 And VC <> "" Then
                            Dim VA1 As String = ""
                            ExcelView.GetLock()
                            If IsPro Then
                                VA1 = Shape.TopLeftCell.Address
                            Else
                                VA1 = ExcelView.RangeSelection.Address
                            End If
                            ExcelView.ReleaseLock()
                            ClearCmdB()
                            VC = GetVar(VC, "", "", "")
                            VC = ReplaceWhere(VC, VA1)
                            If TYPE = 1 Then
                                VC = GetVar(VC, "#当前报表状态", "'" & Application.Current.Resources("C_Add051").ToString() & "'", "")
                            ElseIf TYPE = 2 Then
                                VC = GetVar(VC, "#当前报表状态", "'" & Application.Current.Resources("C_Add052").ToString() & "'", "")
                            ElseIf TYPE = 3 Then
                                VC = GetVar(VC, "#当前报表状态", "'" & Application.Current.Resources("C_Add053").ToString() & "'", "")
                            End If
                            CmdB.CommandText = "SELECT F_0 FROM T_0 WHERE " & VC
                            CmdB.ExecuteType = System.Data.Wpf.Sqlite.DbExecuteType.Reader
                            CmdB.CommandType = System.Data.Wpf.Sqlite.DbCommandType.Text
                            Dim ResultC As System.Data.Wpf.Sqlite.DbCommandExecuteResult = CmdB.Execute()
                            If ResultC.ErrMsg = "" Then
                                If ResultC.ReaderResult.Rows.Count = 0 Then
                                    If VM <> "" Then
                                        C1MessageBox.Show(VM, MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Exclamation)
                                    End If
                                    If VN Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                End If
                            Else
                                C1MessageBox.Show(ResultC.ErrMsg, MsgT3 & "E2098", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                                Return False
                            End If
                            ResultC = Nothing
                            GC.Collect()
                        End If

                        For i = 1 To FormulaP.Length
                            Formula2 = Split(FormulaP(i - 1), "=")

                            If Formula2.Length = 2 Then
                                Dim Mivabex As String

                                ExcelView.GetLock()
                                Try
                                Mivabex = Replace(Formula2(1), " ", "")
                                Mivabex = Replace(Mivabex, "本报表.", "")
                                Mivabex = Replace(Mivabex, "[", "")
                                Mivabex = Replace(Mivabex, "]", "")

                                '增加支持表
                                If InStr(Mivabex, ".") > 0 Then
                                    Dim s1() As String
                                    s1 = Split(Mivabex, ".")
                                    Mivabex = s1(1)
                                End If

                                If ExcelView.ActiveWorkbook.Names(Mivabex) IsNot Nothing Then
                                    Dim LB As IEnumerable(Of DataRow) = From dr In Ds.Tables("SYS_TABLEFIELD").Rows
                                                    Where dr.Item("RID") = HT And dr.Item("FIELDNAME") = Mivabex

                                    If LB.Count > 0 Then
                                        If LB(0)("TABLETYPE") = 1 Then
                                            If (Range(Mivabex).Cells(0, 0).Value Is Nothing) Then
                                                SQLTC = SQLTC & Replace(Formula2(0), " ", "") & "=,"
                                            Else
                                                SQLTC = SQLTC & Replace(Formula2(0), " ", "") & "=" & Range(Mivabex).Cells(0, 0).Value.ToString & ","
                                            End If
                                        Else
                                            Dim D As Integer = ExcelView.RangeSelection.Row - Range(Mivabex).Row
                                            If D >= 0 Then
                                                If (Range(Mivabex).Cells(D, 0).Value Is Nothing) Then
                                                    SQLTC = SQLTC & Replace(Formula2(0), " ", "") & "=,"
                                                Else
                                                    SQLTC = SQLTC & Replace(Formula2(0), " ", "") & "=" & Range(Mivabex).Cells(D, 0).Value.ToString & ","
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    SQLTC = SQLTC & Replace(Formula2(0), " ", "") & "=" & Mivabex & ","
                                End If
                                Finally
                                    ExcelView.ReleaseLock()
                                End Try
                            End If
                        Next

                        Dim DW As New C1Window
                        Dim RV As New ReportView

                        DW.Style = Application.Current.Resources("C1WindowStyle")
                        RV.TYPE = "1"
                        RV.RID = HT '表单编号
                        RV.B_Close.Visibility = System.Windows.Visibility.Collapsed
                        RV.ID = "" '数据编号
                        RV.JM = "1" '加密状态
                        RV.TFV = SQLTC '传递的字段值
                        RV.W = DW

                        DW.CenterOnScreen()
                        DW.Width = 960
                        DW.Height = 580
                        DW.Header = Application.Current.Resources("C_Report033").ToString & "-" & TN
                        '注册窗口最大化时向左移动问题
                        DW.Content = RV
                        AddHandler DW.WindowStateChanged, AddressOf KBModule.WindowStateChanged
                        AddHandler DW.Closed, AddressOf MTBClosed
                        DW.Show()
                    Else
                        C1MessageBox.Show(Application.Current.Resources("C_Add055").ToString, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Alert)
                    End If
                Else
                    C1MessageBox.Show(Result.ErrMsg, MsgT3 & "E2094", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                    Return False
                End If
            End If
        Catch ex As Exception
            LoadPB.IsIndeterminate = False
            ChildErrorShow("E2094:" & FN, ex.Message, "")
            Return False
        End Try
        Return True
    End Function

    Private Function ExecLBFormula(ByVal index As Integer, ByVal T As Integer, ByVal E As Integer, ByVal A As String, ByVal ChangeAddress As String, ByVal FQ As IEnumerable(Of DataRow)) As Boolean
        Try
            If Not TYPE = 3 Or Right(A, 4) = "VIEW" Then
                Dim FID As String = FQ(index)("FID")
                Dim LW As String = FQ(index)("LISTWC")
                Dim IWD As Boolean = FQ(index)("ISFILLDETAIL")
                Dim IsPro As Boolean = FQ(index)("ISPROCEDURE")
                ExcelView.GetLock()
                If IsPro And Shape IsNot Nothing Then
                    Shape.TopLeftCell.Select()
                End If
                ExcelView.ReleaseLock()
                Dim DW As New C1Window
                Dim LVBA As New ReportList
                If LW = "" Then
                    DW.Width = 715
                    DW.Height = 440
                Else
                    Dim S1 As String() = Split(LW, "|")
                    Dim S2 As String() = Split(S1(0), "*")
                    DW.Width = S2(0)
                    DW.Height = S2(1)
                    DW.ShowMaximizeButton = S1(1)
                    DW.IsResizable = S1(1)
                    If S1.Length >= 8 Then
                        ListYN = S1(7)
                    End If
                End If

                If ListYN And listID <> FID Then
                    listChild = LVBA
                    listID = FID
                ElseIf ListYN And listChild IsNot Nothing And listID = FID Then
                    LVBA = listChild
                    LVBA.LoadListData()
                End If
                Events = True
                LVBA.FID = FID
                LVBA.IWD = IWD
                LVBA.AUID = AUID
                LVBA.IsWF = IsWF
                LVBA.WFEF = WFEF
                LVBA.MaList = MaList
                LVBA.Mblist = MbList
                LVBA.ImgList = ImgList
                LVBA.EW = ExcelView
                LVBA.DT = Ds.Tables("SYS_TABLEFIELD")
                LVBA.DJ = Ds.Tables("SYSOBJECTS")
                LVBA.DI = Ds.Tables("SYS_IMAGE")
                LVBA.W = DW
                LVBA.RP = Me
                LVBA.LayoutRoot.Margin = New Thickness(0)
                LVBA.IsProtect = IsProtect
                DW.Content = LVBA
                DW.Header = Application.Current.Resources("C_List007").ToString
                DW.Style = Application.Current.Resources("C1WindowStyle")
                DW.ShowMinimizeButton = False
                DW.CenterOnScreen()
                DW.ShowModal()
                AddHandler DW.Closed, AddressOf ListWindowClose
            End If
        Catch ex As Exception
            LoadPB.IsIndeterminate = False
            C1MessageBox.Show(ex.Message, MsgT3 & "E2095", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Return False
        End Try
        Return True
    End Function

    Private Sub DateTimePicker_DateValidationError(ByVal sender As Object, ByVal e As System.Windows.Controls.DatePickerDateValidationErrorEventArgs) Handles DateTimePicker.DateValidationError
        If sender.GetType.ToString = "C1.Wpf.DateTimeEditors.C1TimeEditor" Then
            If Not IsDate(e.Text) Then
                C1MessageBox.Show("日期格式不正确！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Alert)
            Else
                CType(sender, C1TimeEditor).Value = CDate(e.Text).TimeOfDay
            End If
        End If
    End Sub

End Class
