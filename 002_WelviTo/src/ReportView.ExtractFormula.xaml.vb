Imports System.Windows
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear

Partial Public Class ReportView
    Inherits System.Windows.Controls.UserControl

    Private Function ExecTQFormula(index As Integer, T As Integer, E As Integer, ChangeAddress As String, FQ As IEnumerable(Of DataRow)) As Boolean
        ''如果单元格有公式化函数，则按顺序执行
        Dim IsFillDetail As Boolean               '是否填充明细数据
        Dim ValueList() As String            '自动编码列表
        Dim FormulaWhere As String                '条件设置，备用
        Dim FormulaContent As String              '公式化函数
        Dim FillTable As String                   '填充表
        Dim DeleteCol As String
        Dim SortCol As String                     '排序列
        Dim StyleList() As String
        Dim StyleStr As String
        Dim FormulaName As String '函数名称
        Dim FID As String       '函数ID
        Dim ManuAdd As String
        Dim C_MsgSql As String '消息
        Dim ExecSQL As String
        Dim SortYN As Boolean
        Dim MRL As Integer
        Dim FieldPart() As String
        Dim ColumnArray As New Collection, FieldArray As New Collection
        Dim ValueArray As New Collection, FieldBack As New Collection, FNBack As New Collection, FLBack As New Collection, PYCList As New Collection
        Dim i, j As Integer
        Dim FlagInteger As Integer
        StyleList = {0}
        FormulaName = ""
        ExecSQL = ""
        Try
            FID = FQ(index)("FID").ToString
            FormulaName = FQ(index)("FORMULANAME").ToString
            FormulaContent = FQ(index)("FORMULACONTENT").ToString
            FormulaWhere = FQ(index)("FORMULAWHERE").ToString
            DeleteCol = FQ(index)("DELETEROW").ToString
            FillTable = FQ(index)("FILLTABLE").ToString
            IsFillDetail = FQ(index)("ISFILLDETAIL")
            Dim IsFlow As Boolean = FQ(index)("ISFLOW")
            Dim IsProcedure As Boolean = FQ(index)("ISPROCEDURE")
            Dim IsClearAll As Boolean = FQ(index)("ISCLEARALL")
            Dim IsClearFill As Boolean = FQ(index)("ISCLEARFILL")
            SortCol = FQ(index)("COLUMNSORT").ToString
            Dim IsTempTable As Boolean = FQ(index)("ISTEMPTABLE")
            Dim IsTop As Integer = FQ(index)("ISTOP")
            Dim IsDistinct As Boolean = FQ(index)("ISDISTINCT")
            Dim IsClearMatch As Boolean = FQ(index)("ISCLEARMATCH")
            Dim IsPreview As Boolean = FQ(index)("ISPREVIEW")
            Dim IsUL As Boolean = FQ(index)("ISUL")
            ManuAdd = FQ(index)("VC").ToString
            C_MsgSql = FQ(index)("VM").ToString
            Dim C_VN As Boolean = FQ(index)("VN")
            FormulaContent = ReplaceWhere(FormulaContent, ChangeAddress)
            FormulaContent = Replace(FormulaContent, "[", "")
            FormulaContent = Replace(FormulaContent, "]", "")

            If FQ(index)("FLOWNODES") IsNot Nothing Then
                Dim FlowNodes As String = FQ(index)("FLOWNODES").ToString
            End If
            If VerID = 2 Then
                If InStr(FormulaContent.ToUpper, "INSERT") > 0 Or InStr(FormulaContent.ToUpper, "UPDATE") > 0 Or InStr(FormulaContent.ToUpper, "DELETE") > 0 Then
                    Return True
                End If
                If InStr(FormulaWhere.ToUpper, "INSERT") > 0 Or InStr(FormulaWhere.ToUpper, "UPDATE") > 0 Or InStr(FormulaWhere.ToUpper, "DELETE") > 0 Then
                    Return True
                End If
            ElseIf VerID = 3 Then
                If FQ(index)("ISPROCEDURE") = True And FQ(index)("FORMULAWHERE") <> "" Then
                    ClearCmdB()
                    CmdB.CommandText = "SELECT F_0 FROM T_0 WHERE " + ReplaceWhere(FQ(index)("FORMULAWHERE").ToString, "")
                    CmdB.ExecuteType = DbExecuteType.Reader
                    CmdB.CommandType = DbCommandType.Text
                    Dim ER = CmdB.Execute()
                    If ER.ErrMsg = "" Then
                        If ER.ReaderResult.Rows.Count = 0 Then
                            Return True
                        End If
                    Else
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add061") + vbLf + ER.ErrMsg, MsgT3, C1.WPF.C1MessageBoxButton.OK)
                        Return False
                    End If
                    ER = Nothing
                    GC.Collect()
                End If
                If ManuAdd <> "" Then
                    ClearCmdB()
                    ManuAdd = GetVar(ManuAdd, "", "", "")
                    ManuAdd = ReplaceWhere(ManuAdd, "")
                    If TYPE = 1 Then
                        ManuAdd = GetVar(ManuAdd, "#当前报表状态", "'" + Application.Current.Resources("C_Add051") + "'", "")
                    ElseIf TYPE = 2 Then
                        ManuAdd = GetVar(ManuAdd, "#当前报表状态", "'" + Application.Current.Resources("C_Add052") + "'", "")
                    ElseIf TYPE = 3 Then
                        ManuAdd = GetVar(ManuAdd, "#当前报表状态", "'" + Application.Current.Resources("C_Add053") + "'", "")
                    End If
                    If VerID = 3 Then
                        FormulaContent = GetVar(FormulaContent, "#传递ID", "'" + TDID + "'", "")
                        FormulaWhere = GetVar(FormulaWhere, "#传递ID", "'" + TDID + "'", "")
                    End If
                    CmdB.CommandText = "SELECT F_0 FROM T_0 WHERE " + ManuAdd
                    CmdB.ExecuteType = DbExecuteType.Reader
                    CmdB.CommandType = DbCommandType.Text
                    Dim ER = CmdB.Execute()
                    If ER.ErrMsg = "" Then
                        If ER.ReaderResult.Rows.Count = 0 Then
                            If C_MsgSql <> "" Then
                                C1.WPF.C1MessageBox.Show(C_MsgSql, MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Information)
                            End If
                            If C_VN = True Then
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    Else
                        ChildErrorShow("E2097:" + FormulaName, ER.ErrMsg, "")
                        Return False
                    End If
                    ER = Nothing
                    GC.Collect()
                End If
            End If
            '处理Distinct关键字的SQL语句
            If InStr(1, FormulaContent, "Distinct", CompareMethod.Text) > 0 Or InStr(1, FormulaContent, "DISTINCT", CompareMethod.Text) > 0 Then
                If IsTop > 0 Then
                    FormulaContent = Replace(FormulaContent, "SELECT DISTINCT", "SELECT DISTINCT TOP " + IsTop.ToString + " ")
                    FormulaContent = Replace(FormulaContent, "Select Distinct", "SELECT DISTINCT TOP " + IsTop.ToString + " ")
                    FormulaContent = Replace(FormulaContent, "Select DISTINCT", "SELECT DISTINCT TOP " + IsTop.ToString + " ")
                End If
            Else
                If IsTop > 0 Then
                    FormulaContent = Replace(FormulaContent, "SELECT ", "SELECT TOP " + IsTop.ToString + " ")
                    FormulaContent = Replace(FormulaContent, "Select ", "SELECT TOP " + IsTop.ToString + " ")
                End If
            End If
            If VerID = 2 Then
            ElseIf VerID = 3 Then
                '处理结果样式
                If IsProcedure = True Then
                    If InStr(FormulaContent, "|") = 0 Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add060"), MsgT1, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning)
                        Return False
                    End If
                    FormulaContent = ReplaceWhere(FormulaContent, "")
                    FormulaContent = Replace(FormulaContent, "[", "")
                    FormulaContent = Replace(FormulaContent, "]", "")
                    StyleList = Split(FormulaContent, "|")
                    FormulaContent = StyleList(0)
                    StyleStr = StyleList(1)
                    StyleList = Split(StyleStr, ",")
                    FormulaWhere = ""
                End If
            End If
            FormulaContent = GetVar(FormulaContent, "#当前节点编号", "'" + WNID + "'", "")
            FormulaContent = GetVar(FormulaContent, "", "", AUID)
            FormulaWhere = GetVar(FormulaWhere, "", "", AUID)
            If TYPE = 1 Then
                FormulaContent = GetVar(FormulaContent, "#当前报表状态", "'" + Application.Current.Resources("C_Add051") + "'", "")
                FormulaWhere = GetVar(FormulaWhere, "#当前报表状态", "'" + Application.Current.Resources("C_Add051") + "'", "")
            ElseIf TYPE = 2 Then
                FormulaContent = GetVar(FormulaContent, "#当前报表状态", "'" + Application.Current.Resources("C_Add052") + "'", "")
                FormulaWhere = GetVar(FormulaWhere, "#当前报表状态", "'" + Application.Current.Resources("C_Add052") + "'", "")
            ElseIf TYPE = 3 Then
                FormulaContent = GetVar(FormulaContent, "#当前报表状态", "'" + Application.Current.Resources("C_Add053") + "'", "")
                FormulaWhere = GetVar(FormulaWhere, "#当前报表状态", "'" + Application.Current.Resources("C_Add053") + "'", "")
            End If
            If VerID = 3 Then
                FormulaContent = GetVar(FormulaContent, "#传递ID", "'" + TDID + "'", "")
                FormulaWhere = GetVar(FormulaWhere, "#传递ID", "'" + TDID + "'", "")
            End If
            SQL = FormulaContent + " " + ReplaceWhere(FormulaWhere, ChangeAddress)
            If VerID = 3 And IsTempTable Then
                InsertData(False, IsTempTable)
                SQL = ReplaceTempTable(SQL)
            End If
            ExecSQL = SQL
            If Test And VerID = 3 Then
                DeBugText.Text = DeBugText.Text + "<<<<<<<<<<" + FormulaName + ">>>>>>>>>>" + Environment.NewLine + SQL + Environment.NewLine
            End If
            If InStr(SQL.ToUpper, "MASTER") > 0 OrElse InStr(SQL.ToUpper, "SYSDATABASES") > 0 OrElse InStr(SQL.ToUpper, "SYSOBJECTS") > 0 Then
                C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Dict028"), MsgT3 + "E2041", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                Return False
            End If
            If VerID = 2 Then
                If InStr(SQL.ToUpper, "EXEC") > 0 OrElse InStr(SQL.ToUpper, "SP_") > 0 Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add057"), MsgT3 + "E2041", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                    Return False
                End If
                If InStr(SQL.ToUpper, ".DBO.") > 0 Or InStr(SQL.ToUpper, ".[DBO].") > 0 Or InStr(SQL.ToUpper, "OPENQUERY") > 0 Or InStr(SQL.ToUpper, "..") > 0 Then
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add058"), MsgT3 + "E2038", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                    Return False
                End If
                For i = 1 To Ds.Tables("SYSOBJECTS").Rows.Count
                    If InStr(SQL.ToUpper, Ds.Tables("SYSOBJECTS").Rows(i - 1)(0).ToString.ToUpper) > 0 Then
                        C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Add059"), MsgT3 + "E2040", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                        Return False
                    End If
                Next
            End If
            ClearCmdB()
            CmdB.CommandText = SQL
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.CommandType = DbCommandType.Text
            Dim TR = CmdB.Execute()
            If TR.ErrMsg = "" Then
                Dim ResultDT As DataTable = TR.ReaderResult
                TR.ReaderResult = Nothing
                GC.Collect()
                If IsProtect Then
                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                End If
                If IsFillDetail = False Then
                    If E = 2 Or E = 5 Then
                        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                    End If
                    If IsProcedure = True Then
                        For j = 1 To ResultDT.Columns.Count
                            For I1 = 1 To StyleList.Length
                                Dim ch() As String = Split(StyleList(I1 - 1), " AS ")
                                If ch(0) = ResultDT.Columns(j - 1).ColumnName Then
                                    ResultDT.Columns(j - 1).ColumnName = ch(1)
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                    '清空所有数据---------------------
                    If IsClearAll Then
                        Dim FRows As IEnumerable(Of DataRow) = From ROW As DataRow In Ds.Tables("SYS_TABLEFIELD").Rows Where ROW("TABLETYPE") = 1
                        ExcelView.GetLock()
                        For I1 = 1 To FRows.Count
                            If IsProtect Then
                                ProtectExcel(False, ExcelView.ActiveWorkbook)
                            End If
                            FN = FRows(I1 - 1)("FIELDNAME").ToString
                            If Range(FN).Cells(0, 0).Value IsNot Nothing Then
                                Dim ShapeName As String = Range(FN).Cells(0, 0).Value.ToString
                                If ExcelView.ActiveWorksheet.Shapes(ShapeName) IsNot Nothing Then
                                    ExcelView.ActiveWorksheet.Shapes(ShapeName).Delete()
                                End If
                            End If
                            Range(FRows(I1 - 1)("FIELDNAME")).ClearContents()
                        Next
                        ExcelView.ReleaseLock()
                    End If
                    For I = 1 To ResultDT.Columns.Count
                        FieldPart = Split(ResultDT.Columns(I - 1).ColumnName, "x")
                        FN = FieldPart(0)
                        If FieldPart.Length = 2 Then
                            '清空数据
                            If IsClearFill And IsClearAll = False Then
                                If IsProtect Then
                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                End If
                                ExcelView.GetLock()
                                If Range(FieldPart(0)).Cells(0, 0).Value IsNot Nothing Then
                                    Dim ShapeName As String = Range(FieldPart(0)).Cells(0, 0).Value.ToString
                                    If ExcelView.ActiveWorksheet.Shapes(ShapeName) IsNot Nothing Then
                                        ExcelView.ActiveWorksheet.Shapes(ShapeName).Delete()
                                    End If
                                End If

                                Range(FieldPart(0)).ClearContents()
                                If Range(FieldPart(0)).HasValidation Then
                                    If Range(FieldPart(0)).Validation.Type = SpreadsheetGear.ValidationType.List Then
                                        Range(FieldPart(0)).Validation.Delete()
                                    End If
                                End If
                                ExcelView.ReleaseLock()
                            End If
                            '赋值
                            If FieldPart(1) = "FN" Or FieldPart(1) = "FL" Then
                                ExcelView.GetLock()
                                If ResultDT.Rows.Count > 0 Then
                                    If ResultDT.Rows(0)(I - 1) IsNot Nothing Then
                                        If IsProtect Then
                                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                                        End If
                                        Dim FmtCode As String
                                        FmtCode = Range(FieldPart(0)).Cells(0, 0).NumberFormat
                                        If ResultDT.Columns(I - 1).DataType.ToString = "System.DateTime" Then
                                            Range(FieldPart(0)).Cells(0, 0).Value = Format(ResultDT.Rows(0)(I - 1), "yyyy-MM-dd HH:mm:ss")
                                        Else
                                            Range(FieldPart(0)).Cells(0, 0).Value = ResultDT.Rows(0)(I - 1).ToString
                                        End If
                                        If IsProtect Then
                                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                                        End If
                                        Range(FieldPart(0)).Cells(0, 0).NumberFormat = FmtCode
                                        If Me.ImgList.Contains(FieldPart(0)) And ResultDT.Rows(0)(I - 1).GetType().ToString <> "System.Byte[]" Then
                                            If ResultDT.Rows(0)(I - 1) IsNot Nothing Then
                                                FileName = ResultDT.Rows(0)(I - 1)
                                                If IsProtect Then
                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                End If
                                                Range(FieldPart(0)).Cells(0, 0).Value = FileName
                                                Range(FieldPart(0)).Cells(0, 0).NumberFormat = ";;;"
                                                FileImg(ExcelView.ActiveWorkbook, Me.Range, FieldPart(0), FieldPart(1), FileName, 0, Ds.Tables("SYS_IMAGE"), Me.TYPE, Me.IsWF, Me.WFEF, Me.IsProtect)
                                            End If
                                        ElseIf Me.ImgList.Contains(FieldPart(0)) And ResultDT.Rows(0)(I - 1).GetType().ToString = "System.Byte[]" Then
                                            Dim base() As Byte = ResultDT.Rows(0)(I - 1)
                                            If base.Length > 1 Then
                                                Dim ImgLeft As Double = Range(FieldPart(0)).Worksheet.WindowInfo.ColumnToPoints(Range(FieldPart(0)).Column) + 1.5
                                                Dim ImgTop As Double = Range(FieldPart(0)).Worksheet.WindowInfo.RowToPoints(Range(FieldPart(0)).Row) + 1.5
                                                Dim ImgWidth As Double = Range(FieldPart(0)).Width - 2
                                                Dim ImgHeight As Double = Range(FieldPart(0)).Height - 2
                                                Try
                                                    Dim NewImage As SpreadsheetGear.Shapes.IShape
                                                    If TYPE <> "3" And FieldPart(1) = "FN" Then
                                                        NewImage = Range(FieldPart(0)).Worksheet.Shapes.AddPicture(base, ImgLeft, ImgTop, ImgWidth, ImgHeight)
                                                        NewImage.Locked = False
                                                    Else
                                                        NewImage = Range(FieldPart(0)).Worksheet.Shapes.AddPicture(base, ImgLeft, ImgTop, ImgWidth, ImgHeight)
                                                    End If
                                                    If IsProtect Then
                                                        ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                    End If
                                                    NewImage.Name = System.Guid.NewGuid().ToString
                                                    Range(FieldPart(0)).Cells(0, 0).Value = NewImage.Name
                                                    Range(FieldPart(0)).Cells(0, 0).NumberFormat = ";;;"
                                                    Dim ImgRow As DataRow = Ds.Tables("SYS_IMAGE").NewRow
                                                    ImgRow("FILEID") = NewImage.Name
                                                    ImgRow("FIELDNAME") = FieldPart(0)
                                                    ImgRow("IMGDATA") = base
                                                    Ds.Tables("SYS_IMAGE").Rows.Add(ImgRow)
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        End If
                                        If FieldPart(1) = "FL" Then
                                            Range(FieldPart(0)).Cells(0, 0).Locked = True
                                        End If
                                    End If
                                End If
                                ExcelView.ReleaseLock()
                            End If
                            ''处理自动编码
                            If FieldPart(1) = "AN" Or FieldPart(1) = "AL" Then
                                ExcelView.GetLock()
                                If ResultDT.Rows.Count > 0 Then
                                    If ResultDT.Rows(0)(I - 1) IsNot Nothing Then
                                        If Range(FieldPart(0)).Cells(0, 0).Text = "" Then
                                            Dim Value As String = ResultDT.Rows(0)(I - 1).ToString()
                                            Dim CodeList() As String = Split(GetAutoID(Value, 1), ",")
                                            If CodeList.Length = 2 Then
                                                If IsProtect Then
                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                End If
                                                Range(FieldPart(0)).Cells(0, 0).Value = CodeList(0)
                                            End If
                                            If FieldPart(1) = "AL" Then
                                                If IsProtect Then
                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                End If
                                                Range(FieldPart(0)).Cells(0, 0).Locked = True
                                            End If
                                        End If
                                    End If
                                End If
                                ExcelView.ReleaseLock()
                            End If

                            ''处理Combox的显示字段
                            If FieldPart(1) = "CN" Or FieldPart(1) = "CL" Then
                                ExcelView.GetLock()
                                Dim XLC As Integer, DC As Integer
                                Dim FN1 As String, FN2 As String, VCob As String
                                VCob = ""
                                DC = ResultDT.Rows.Count
                                XLC = ExcelView.ActiveWorkbook.Worksheets("XLLY").UsedRange.RowCount
                                If XLC = 1 Then
                                    If ExcelView.ActiveWorkbook.Worksheets("XLLY").Cells(0, 0).Value Is Nothing Then
                                        XLC = 0
                                    End If
                                End If
                                ExcelView.ReleaseLock()
                                If IsProtect Then
                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                End If
                                RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                ExcelView.GetLock()
                                ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A:A").NumberFormat = "@"
                                For I1 = 1 To ResultDT.Rows.Count
                                    If I1 = 1 Then
                                        ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + I1)).Value = ""
                                        ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + I1)).Interior.ColorIndex = 15
                                    End If
                                    If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                        ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + I1 + 1)).Value = ResultDT.Rows(I1 - 1)(I - 1).ToString
                                        If InStr(ResultDT.Rows(I1 - 1)(I - 1), "|") > 0 And VCob = "" Then
                                            VCob = Replace(ResultDT.Rows(I1 - 1)(I - 1).ToString(), "|", ",")
                                        End If
                                    End If
                                Next
                                ExcelView.ReleaseLock()
                                If DC > 0 Then
                                    FN1 = FieldPart(0) + "_XLLY"
                                    FN2 = "=XLLY!$A$" + CStr(XLC + 1) + ":$A$" + CStr(XLC + DC + 1)
                                    ExcelView.GetLock()
                                    ExcelView.ActiveWorkbook.Names.Add(FN1, FN2)
                                    If E <> 2 And E <> 1 Then
                                        Range(FieldPart(0)).ClearContents()
                                    End If
                                    Range(FieldPart(0)).Validation.Delete()
                                    With Range(FieldPart(0)).Validation
                                        If FieldPart(1) = "CN" Then
                                            If VCob <> "" Then
                                                .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, VCob, "")
                                            Else
                                                .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, "=" + FN1, "")
                                            End If
                                            .ShowError = False
                                        End If
                                        If FieldPart(1) = "CL" Then
                                            If VCob <> "" Then
                                                .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, VCob, "")
                                            Else
                                                .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, "=" + FN1, "")
                                            End If
                                            .IgnoreBlank = False
                                            .ErrorTitle = MsgT1
                                            .ErrorMessage = Application.Current.Resources("C_Add027")
                                        End If
                                    End With
                                    ExcelView.ReleaseLock()

                                End If
                                If E <> 2 And E <> 5 Then
                                    AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                End If
                            End If
                            If FieldPart(1) = "MS" Or FieldPart(1) = "SS" Or FieldPart(1) = "SL" Then
                                If MultCombo Is Nothing Then
                                    MultCombo = New Collection
                                    MultComboValue = New Collection
                                    MultComboType = New Collection
                                    MultComboID = New Collection
                                    MultComboSL = New Collection
                                    MultComboMM = New Collection
                                End If
                                If MultCombo.Contains(FieldPart(0)) Then
                                    MultCombo.Remove(FieldPart(0))
                                    MultComboValue.Remove(FieldPart(0))
                                    MultComboType.Remove(FieldPart(0))
                                    MultComboID.Remove(FieldPart(0))
                                    MultComboMM.Remove(FieldPart(0))
                                End If
                                If MultComboSL.Contains(FID) Then
                                    MultComboSL.Remove(FID)
                                End If
                                Dim ComboList As New List(Of Object)
                                Dim ComboStrList() As String
                                Dim IsCommon As Boolean = False
                                For I1 = 1 To ResultDT.Rows.Count
                                    If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                        If InStr(ResultDT.Rows(I1 - 1)(I - 1), "|") > 0 Then
                                            If IsCommon = False Then
                                                IsCommon = True
                                                ComboStrList = Split(ResultDT.Rows(I1 - 1)(I - 1).ToString(), "|")
                                                For IComboStr = 1 To ComboStrList.Length - 1
                                                    ComboList.Add(ComboStrList(IComboStr))
                                                Next
                                            End If
                                        Else
                                            ComboList.Add(ResultDT.Rows(I1 - 1)(I - 1).ToString)
                                        End If
                                    Else
                                        ComboList.Add("")
                                    End If
                                Next
                                MultCombo.Add(FieldPart(0), FieldPart(0))
                                MultComboValue.Add(ComboList, FieldPart(0))
                                MultComboType.Add(FieldPart(1), FieldPart(0))
                                MultComboID.Add(FID, FieldPart(0))
                                MultComboMM.Add(IsFillDetail, FieldPart(0))
                                If FieldPart(1) = "SL" Then
                                    MultComboSL.Add(FieldPart(0), FID)
                                End If
                            End If
                        End If
                    Next
                    If E = 2 Or E = 5 Then
                        AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                    End If
                Else
                    UnMergeField(ExcelView.ActiveWorkbook, MbList)
                    ExcelView.ActiveWorkbookSet.Calculation = Calculation.Manual
                    ExcelView.GetLock()
                    If ExcelView.ActiveWorkbook.Names(FillTable) Is Nothing Then
                        Dim FRows As IEnumerable(Of DataRow) = From ROW As DataRow In Ds.Tables("SYS_TABLEFIELD").Rows Where ROW("FIELDNAME").ToString.Substring(0, 2) = FillTable
                        If FRows.Count > 0 Then
                            FillTable = FRows(0)("FIELDNAME")
                        Else
                            ExcelView.ReleaseLock()
                            ExcelView.ActiveWorkbookSet.Calculation = Calculation.Automatic
                            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                            MergeField(ExcelView.ActiveWorkbook, MbList)
                            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                            Return False
                        End If
                    End If
                    Range = Range(FillTable).Worksheet.Range
                    If Range.Worksheet.AutoFilter IsNot Nothing Then
                        Range.Worksheet.AutoFilter.ShowAllData()
                    End If
                    ExcelView.ReleaseLock()
                    If IsProcedure = True Then
                        For j = 1 To ResultDT.Columns.Count
                            For I1 = 1 To StyleList.Length
                                Dim ch() As String = Split(StyleList(I1 - 1), " AS ")
                                If ch(0) = ResultDT.Columns(j - 1).ColumnName Then
                                    ResultDT.Columns(j - 1).ColumnName = ch(1)
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                    If DeleteCol Then
                        ExcelView.GetLock()
                        If E <> 2 And E <> 5 Then
                            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                        End If
                        If IsProtect Then
                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                        End If

                        UnMerge(True, Workbook, MaList)
                        For I1 = 1 To Range(FillTable).RowCount - 2
                            Range(FillTable).Cells(1, 0).EntireRow.Delete()
                        Next
                        UnMerge(False, Workbook, MaList)
                        If E <> 2 And E <> 5 Then
                            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                        End If
                        ExcelView.ReleaseLock()
                    End If
                    If IsClearFill Then
                        If RowList.Contains(FillTable) Then
                            RowList.Remove(FillTable)
                        End If
                    End If
                    '清空所有数据---------------------
                    If IsClearAll Then
                        If RowList.Contains(FillTable) Then
                            RowList.Remove(FillTable)
                        End If
                        ExcelView.GetLock()
                        If E <> 2 And E <> 5 Then
                            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                        End If
                        For I1 = 1 To Ds.Tables("SYS_TABLEFIELD").Rows.Count
                            If Ds.Tables("SYS_TABLEFIELD").Rows(I1 - 1)("TABLENAME") = FillTable Then
                                If Range(Ds.Tables("SYS_TABLEFIELD").Rows(I1 - 1)("FIELDNAME")).HasFormula = False Then
                                    If IsProtect Then
                                        ProtectExcel(False, ExcelView.ActiveWorkbook)
                                    End If

                                    Range(Ds.Tables("SYS_TABLEFIELD").Rows(I1 - 1)("FIELDNAME")).ClearContents()
                                    If Me.ImgList.Contains(Ds.Tables("SYS_TABLEFIELD").Rows(I1 - 1)("FIELDNAME")) Then
                                        Dim ShapeName As String
                                        For IShape As Integer = 1 To Ds.Tables("SYS_IMAGE").Rows.Count
                                            ShapeName = Ds.Tables("SYS_IMAGE").Rows(IShape - 1)("FILEID")
                                            Try
                                                ExcelView.ActiveWorksheet.Shapes(ShapeName).Delete()
                                            Catch ex As Exception

                                            End Try
                                        Next
                                    End If
                                End If
                            End If
                        Next
                        If E <> 2 And E <> 5 Then
                            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                        End If
                        ExcelView.ReleaseLock()
                    End If
                    Dim CT As Integer
                    ExcelView.GetLock()
                    CT = Range(FillTable).RowCount
                    MRL = Range(FillTable).Row
                    ExcelView.ReleaseLock()
                    ColumnArray.Clear()
                    FieldBack.Clear()
                    FNBack.Clear()
                    FLBack.Clear()
                    ExcelView.GetLock()
                    If E <> 2 And E <> 5 Then
                        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                    End If
                    ''定位器固定排在第一位
                    For I = 1 To ResultDT.Columns.Count
                        FieldPart = Split(ResultDT.Columns(I - 1).ColumnName, "x")
                        FN = FieldPart(0)
                        If FieldPart.Length = 2 Then
                            If FieldPart(1) = "FP" Then
                                ColumnArray.Add(FieldPart(0))
                            ElseIf FieldPart(1) = "FN" Or FieldPart(1) = "FL" Then
                                FieldBack.Add(FieldPart(0))
                            ElseIf FieldPart(1) = "CN" Or FieldPart(1) = "CL" Or FieldPart(1) = "SS" Or FieldPart(1) = "MS" Then
                                FNBack.Add(FieldPart(0))
                            ElseIf FieldPart(1) = "AN" Or FieldPart(1) = "AL" Then
                                FLBack.Add(FieldPart(0))
                            End If

                            If FieldPart(1) <> "FP" Then
                                ''清空数据
                                If IsClearFill Then
                                    If IsProtect Then
                                        ProtectExcel(False, ExcelView.ActiveWorkbook)
                                    End If
                                    If Me.ImgList.Contains(FieldPart(0)) Then
                                        Dim ShapeName As String
                                        For i1 = 1 To Range(FieldPart(0)).RowCount
                                            If Range(FieldPart(0)).Cells(i1 - 1, 0).Value IsNot Nothing Then
                                                ShapeName = Range(FieldPart(0)).Cells(i1 - 1, 0).Value
                                                If ExcelView.ActiveWorksheet.Shapes(ShapeName) IsNot Nothing Then
                                                    ExcelView.ActiveWorksheet.Shapes(ShapeName).Delete()
                                                End If
                                            End If
                                        Next
                                    End If
                                    Range(FieldPart(0)).ClearContents()
                                End If
                            End If
                            If (From ROW As DataRow In Ds.Tables("SYS_TABLEFIELD").Rows Where ROW("FIELDNAME").ToString.ToUpper() = FieldPart(0) And ROW("ISLOCK") = False).Count > 0 Then
                                Range(FieldPart(0)).Locked = False
                            End If

                        End If
                    Next
                    If E <> 2 And E <> 5 Then
                        AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                    End If
                    ExcelView.ReleaseLock()
                    ''delete blank line
                    If ColumnArray.Count = 0 And FNBack.Count <> ResultDT.Columns.Count And FLBack.Count <> ResultDT.Columns.Count Then
                        If IsProtect Then
                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                        End If
                        ExcelView.GetLock()
                        If E <> 2 And E <> 5 Then
                            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                        End If
                        If ResultDT.Rows.Count > CT - GetRowCount(FillTable) Then
                            Dim Str1 As String = (MRL + CT).ToString() + ":" + (ResultDT.Rows.Count + MRL - 1 + GetRowCount(FillTable)).ToString
                            UnMerge(True, Workbook, MaList)
                            Range(Str1).EntireRow.Insert(InsertShiftDirection.Down)
                            Range(FillTable).Cells(Range(FillTable).RowCount - 1, 0).EntireRow.Copy(Range(Str1).EntireRow, PasteType.All, PasteOperation.None, False, False)
                            UnMerge(False, Workbook, MaList)
                            SpecialCells(Range(Str1).Offset(1, 0).EntireRow, FillTable, "DConst", "Clear", MbList, ExcelView.ActiveWorkbook)
                        End If
                        If E <> 2 And E <> 5 Then
                            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                        End If
                        ExcelView.ReleaseLock()
                        '''处理Picture DropDownlist按钮
                        CopyOcx()
                    End If
                    ''设置新添加行的下拉列表
                    If ChangeAddress <> "" And ResultDT.Rows.Count = 0 And ColumnArray.Count > 0 Then
                        For I = 1 To FNBack.Count
                            ExcelView.GetLock()
                            If Range(FNBack(I)).Cells(Range(ChangeAddress).Row - MRL, 0).HasValidation Then
                                If Range(FNBack(I)).Cells(Range(ChangeAddress).Row - MRL, 0).Validation.Type = SpreadsheetGear.ValidationType.List Then
                                    Range(FNBack(I)).Cells(Range(ChangeAddress).Row - MRL, 0).Validation.Delete()
                                End If
                                If IsClearMatch Then
                                    Range(FNBack(I)).Cells(Range(ChangeAddress).Row - MRL, 0).MergeArea.ClearContents()
                                End If
                            End If
                            ExcelView.ReleaseLock()
                        Next
                        For I = 1 To FieldBack.Count
                            ExcelView.GetLock()
                            If Not Range(FieldBack(I)).Cells(Range(ChangeAddress).Row - MRL, 0).HasFormula Then
                                If IsClearMatch And Range(ChangeAddress).Row - MRL >= 0 Then
                                    Range(FieldBack(I)).Cells(Range(ChangeAddress).Row - MRL, 0).MergeArea.ClearContents()
                                End If
                            End If
                            ExcelView.ReleaseLock()
                        Next

                    End If
                    ValueList = {0}
                    FlagInteger = 0
                    For I1 = 1 To ResultDT.Rows.Count
                        FieldArray.Clear()
                        ValueArray.Clear()
                        PYCList.Clear()
                        If ColumnArray.Count = 0 Then
                            For I = 1 To ResultDT.Columns.Count
                                FieldPart = Split(ResultDT.Columns(I - 1).ColumnName, "x")
                                FN = FieldPart(0)
                                If FieldPart.Length = 2 Then
                                    ''存放FN,FL
                                    If FieldPart(1) = "FN" Or FieldPart(1) = "FL" Then
                                        If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                            If IsProtect Then
                                                ProtectExcel(False, ExcelView.ActiveWorkbook)
                                            End If
                                            ExcelView.GetLock()
                                            Dim FmtCode As String
                                            FmtCode = Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).NumberFormat
                                            If ResultDT.Columns(I - 1).DataType.ToString = "System.DateTime" Then
                                                Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Value = Format(ResultDT.Rows(I1 - 1)(I - 1), "yyyy-MM-dd HH:mm:ss")
                                            Else
                                                Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Value = ResultDT.Rows(I1 - 1)(I - 1).ToString
                                            End If
                                            Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).NumberFormat = FmtCode
                                            If FieldPart(1) = "FL" Then
                                                Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Locked = True
                                            End If
                                            ExcelView.ReleaseLock()
                                            If Me.ImgList.Contains(FieldPart(0)) And ResultDT.Rows(I1 - 1)(I - 1).GetType().ToString <> "System.Byte[]" Then
                                                If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                                    If IsProtect Then
                                                        ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                    End If
                                                    ExcelView.GetLock()
                                                    FileName = ResultDT.Rows(I1 - 1)(I - 1)
                                                    Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Value = FileName
                                                    Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).NumberFormat = ";;;"
                                                    ExcelView.ReleaseLock()
                                                    FileImg(ExcelView.ActiveWorkbook, Me.Range, FieldPart(0), FieldPart(1), FileName, I1 - 1 + GetRowCount(FillTable), Ds.Tables("SYS_IMAGE"), Me.TYPE, Me.IsWF, Me.WFEF, Me.IsProtect)
                                                End If
                                            ElseIf Me.ImgList.Contains(FieldPart(0)) AndAlso ResultDT.Rows(I1 - 1)(I - 1).GetType().ToString = "System.Byte[]" Then
                                                Dim base() As Byte = ResultDT.Rows(I1 - 1)(I - 1)
                                                If base.Length > 1 Then
                                                    Dim ImgLeft As Double = Range(FieldPart(0)).Worksheet.WindowInfo.ColumnToPoints(Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Column) + 1.5
                                                    Dim ImgTop As Double = Range(FieldPart(0)).Worksheet.WindowInfo.RowToPoints(Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Row) + 1.5
                                                    Dim ImgWidth As Double = Range(FieldPart(0)).Width - 2
                                                    Dim ImgHeight As Double = Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Height - 2
                                                    Try
                                                        ExcelView.GetLock()
                                                        Dim NewImage As SpreadsheetGear.Shapes.IShape
                                                        If TYPE <> "3" And FieldPart(1) = "FN" Then
                                                            NewImage = Range(FieldPart(0)).Worksheet.Shapes.AddPicture(base, ImgLeft, ImgTop, ImgWidth, ImgHeight)
                                                            NewImage.Locked = False
                                                        Else
                                                            NewImage = Range(FieldPart(0)).Worksheet.Shapes.AddPicture(base, ImgLeft, ImgTop, ImgWidth, ImgHeight)
                                                        End If
                                                        If IsProtect Then
                                                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                        End If
                                                        NewImage.Name = System.Guid.NewGuid().ToString
                                                        Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Value = NewImage.Name
                                                        Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).NumberFormat = ";;;"
                                                        ExcelView.ReleaseLock()
                                                        Dim ImgRow As DataRow = Ds.Tables("SYS_IMAGE").NewRow
                                                        ImgRow("FILEID") = NewImage.Name
                                                        ImgRow("FIELDNAME") = FieldPart(0)
                                                        ImgRow("IMGDATA") = base
                                                        Ds.Tables("SYS_IMAGE").Rows.Add(ImgRow)
                                                    Catch ex As Exception
                                                        If ExcelView.ActiveWorkbookSet.HasLock = True Then
                                                            ExcelView.ReleaseLock()
                                                        End If

                                                    End Try
                                                End If
                                            End If
                                        Else
                                            If FieldPart(1) = "FL" Then
                                                Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Locked = True
                                            End If
                                        End If

                                    End If
                                    ''处理自动编码
                                    If FieldPart(1) = "AN" Or FieldPart(1) = "AL" Then
                                        If ResultDT.Rows.Count > 1 AndAlso ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing AndAlso Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Text = "" Then
                                            Dim Value As String
                                            Value = ResultDT.Rows(I1 - 1)(I - 1).ToString
                                            If I1 = 1 Then
                                                ValueList = Split(GetAutoID(Value, ResultDT.Rows.Count), ",")
                                            End If
                                            If ValueList.Length > 0 Then
                                                If IsProtect Then
                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                End If
                                                Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Value = ValueList(I1 - 1)
                                            End If
                                            If FieldPart(1) = "AL" Then
                                                Range(FieldPart(0)).Cells(I1 - 1 + GetRowCount(FillTable), 0).Locked = True
                                            End If
                                        End If
                                        If T = 1 And E = 6 Then
                                            Dim RowDataCount As Integer = GetRowDataCount(FillTable, FieldPart(0))
                                            If ResultDT.Rows.Count = 1 And RowDataCount > 0 Then
                                                If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                                    If IsProtect Then
                                                        ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                    End If
                                                    Dim Value As String
                                                    Value = ResultDT.Rows(0)(I - 1).ToString
                                                    ValueList = Split(GetAutoID(Value, RowDataCount), ",")
                                                    If RowList.Contains(FillTable) Then
                                                        Dim X As Integer = RowList(FillTable)
                                                        RowList.Remove(FillTable)
                                                        RowList.Add(X - ResultDT.Rows.Count, FillTable)
                                                    Else
                                                        RowList.Add(0 - ResultDT.Rows.Count, FillTable)
                                                    End If
                                                    For I1_1 = 1 To Range(FieldPart(0)).RowCount
                                                        If GetRowData(FillTable, I1_1 - 1) AndAlso Range(FieldPart(0)).Cells(I1_1 - 1, 0).Text = "" Then
                                                            If ValueList.Length > 0 Then
                                                                If IsProtect Then
                                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                                End If
                                                                RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                                                Range(FieldPart(0)).Cells(I1_1 - 1, 0).Value = ValueList(FlagInteger)
                                                                FlagInteger = FlagInteger + 1
                                                                AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                                            End If
                                                            If FieldPart(1) = "AL" Then
                                                                If IsProtect Then
                                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                                End If
                                                                Range(FieldPart(0)).Cells(I1_1 - 1, 0).Locked = True
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Else
                                            Dim RowDataCount As Integer = GetRowDataCount(FillTable, FieldPart(0))
                                            If ResultDT.Rows.Count = 1 And RowDataCount > 0 Then
                                                If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                                    If IsProtect Then
                                                        ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                    End If
                                                    Dim Value As String
                                                    Value = ResultDT.Rows(0)(I - 1).ToString
                                                    ValueList = Split(GetAutoID(Value, RowDataCount), ",")
                                                    If RowList.Contains(FillTable) Then
                                                        Dim X As Integer = RowList(FillTable)
                                                        RowList.Remove(FillTable)
                                                        RowList.Add(X - ResultDT.Rows.Count, FillTable)
                                                    Else
                                                        RowList.Add(0 - ResultDT.Rows.Count, FillTable)
                                                    End If
                                                    For I1_1 = 1 To Range(FieldPart(0)).RowCount
                                                        If GetRowData(FillTable, I1_1 - 1) AndAlso Range(FieldPart(0)).Cells(I1_1 - 1, 0).Text = "" Then
                                                            If ValueList.Length > 0 Then
                                                                If IsProtect Then
                                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                                End If
                                                                RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                                                Range(FieldPart(0)).Cells(I1_1 - 1, 0).Value = ValueList(FlagInteger)
                                                                FlagInteger = FlagInteger + 1
                                                                AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                                            End If
                                                            If FieldPart(1) = "AL" Then
                                                                If IsProtect Then
                                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                                End If
                                                                Range(FieldPart(0)).Cells(I1_1 - 1, 0).Locked = True
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If


                                        End If
                                    End If
                                    ''处理Combox的显示字段
                                    If (FieldPart(1) = "CN" Or FieldPart(1) = "CL") And I1 = 1 Then
                                        Dim XLC As Integer, DC As Integer
                                        Dim FN1 As String, FN2 As String, VCob As String
                                        VCob = ""
                                        ExcelView.GetLock()
                                        DC = ResultDT.Rows.Count
                                        XLC = ExcelView.ActiveWorkbook.Worksheets("XLLY").UsedRange.RowCount
                                        If XLC = 1 Then
                                            If ExcelView.ActiveWorkbook.Worksheets("XLLY").Cells(0, 0).Value Is Nothing Then
                                                XLC = 0
                                            End If
                                        End If
                                        ExcelView.ReleaseLock()
                                        If IsProtect Then
                                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                                        End If
                                        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                        ExcelView.GetLock()
                                        ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A:A").NumberFormat = "@"
                                        For I3 = 1 To ResultDT.Rows.Count
                                            If I3 = 1 Then
                                                ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + I3)).Value = ""
                                                ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + I3)).Interior.ColorIndex = 15
                                            End If
                                            If ResultDT.Rows(I3 - 1)(I - 1) IsNot Nothing Then
                                                ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + I3 + 1)).Value = ResultDT.Rows(I3 - 1)(I - 1).ToString
                                                If InStr(ResultDT.Rows(I3 - 1)(I - 1), "|") > 0 And VCob = "" Then
                                                    VCob = Replace(ResultDT.Rows(I3 - 1)(I - 1).ToString(), "|", ",")
                                                End If
                                            End If
                                        Next
                                        ExcelView.ReleaseLock()
                                        If DC > 0 Then
                                            FN1 = FieldPart(0) + "_XLLY"
                                            FN2 = "=XLLY!$A$" + CStr(XLC + 1) + ":$A$" + CStr(XLC + DC + 1)
                                            ExcelView.GetLock()
                                            ExcelView.ActiveWorkbook.Names.Add(FN1, FN2)
                                            Range(FieldPart(0)).Validation.Delete()
                                            If RowList.Contains(FillTable) Then
                                                Dim X As Integer = RowList(FillTable)
                                                RowList.Remove(FillTable)
                                                RowList.Add(X - DC, FillTable)
                                            Else
                                                RowList.Add(0 - DC, FillTable)
                                            End If
                                            With Range(FieldPart(0)).Validation
                                                If IsProtect Then
                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                End If
                                                If FieldPart(1) = "CN" Then
                                                    If VCob = "" Then
                                                        .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, "=" + FN1, "")
                                                    Else
                                                        .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, VCob, "")
                                                    End If
                                                    .ShowError = False
                                                End If
                                                If FieldPart(1) = "CL" Then
                                                    If VCob = "" Then
                                                        .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, "=" + FN1, "")
                                                    Else
                                                        .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, VCob, "")
                                                    End If
                                                    .IgnoreBlank = False
                                                    .ErrorTitle = MsgT1
                                                    .ErrorMessage = Application.Current.Resources("C_Add027")
                                                End If
                                            End With
                                            ExcelView.ReleaseLock()


                                        End If
                                    End If
                                    If (FieldPart(1) = "MS" Or FieldPart(1) = "SS" Or FieldPart(1) = "SL") And I1 = 1 Then
                                        If MultCombo Is Nothing Then
                                            MultCombo = New Collection
                                            MultComboValue = New Collection
                                            MultComboType = New Collection
                                            MultComboID = New Collection
                                            MultComboSL = New Collection
                                            MultComboMM = New Collection
                                        End If
                                        If MultCombo.Contains(FieldPart(0)) Then
                                            MultCombo.Remove(FieldPart(0))
                                            MultComboValue.Remove(FieldPart(0))
                                            MultComboType.Remove(FieldPart(0))
                                            MultComboID.Remove(FieldPart(0))
                                            MultComboMM.Remove(FieldPart(0))
                                        End If
                                        If MultComboSL.Contains(FID) Then
                                            MultComboSL.Remove(FID)
                                        End If
                                        Dim ComboList As New List(Of Object)
                                        Dim ComboStrList() As String
                                        Dim IsCommon As Boolean = False
                                        Dim DTC As Integer
                                        DTC = ResultDT.Rows.Count
                                        If RowList.Contains(FillTable) Then
                                            Dim X As Integer = RowList(FillTable)
                                            RowList.Remove(FillTable)
                                            RowList.Add(X - DTC, FillTable)
                                        Else
                                            RowList.Add(0 - DTC, FillTable)
                                        End If
                                        For I4 = 1 To ResultDT.Rows.Count
                                            If ResultDT.Rows(I4 - 1)(I - 1) IsNot Nothing Then
                                                If InStr(ResultDT.Rows(I4 - 1)(I - 1), "|") > 0 Then
                                                    If IsCommon = False Then
                                                        IsCommon = True
                                                        ComboStrList = Split(ResultDT.Rows(I4 - 1)(I - 1).ToString(), "|")
                                                        For IComboStr = 1 To ComboStrList.Length - 1
                                                            ComboList.Add(ComboStrList(IComboStr))
                                                        Next
                                                    End If
                                                Else
                                                    ComboList.Add(ResultDT.Rows(I4 - 1)(I - 1).ToString)
                                                End If
                                            End If
                                        Next
                                        MultCombo.Add(FieldPart(0), FieldPart(0))
                                        MultComboValue.Add(ComboList, FieldPart(0))
                                        MultComboType.Add(FieldPart(1), FieldPart(0))
                                        MultComboID.Add(FID, FieldPart(0))
                                        MultComboMM.Add(IsFillDetail, FieldPart(0))
                                        If FieldPart(1) = "SL" Then
                                            MultComboSL.Add(FieldPart(0), FID)
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            PY = 0
                            Dim CI As Integer = 0    '计算当前FP的行号
                            Dim RR As Integer = 0    '计算重复FP字段的行号
                            ExcelView.ActiveWorkbookSet.Calculation = Calculation.Manual
                            If ResultDT.Rows(I1 - 1).Item(ColumnArray(1) + "xFP") IsNot Nothing Then
                                Dim SearchValue As String
                                Do
                                    If ResultDT.Columns.Item(ColumnArray(1) + "xFP").DataType.ToString() = "System.Decimal" Then
                                        SearchValue = ResultDT.Rows(I1 - 1).Item(ColumnArray(1) + "xFP").ToString
                                        If InStr(SearchValue, ".") > 0 Then
                                            SearchValue = SearchValue.TrimEnd("0"c)
                                            If Right(SearchValue, 1) = "." Then  '后缀最后一位为0
                                                SearchValue = Mid(SearchValue, 1, SearchValue.Length - 1)
                                            End If
                                        End If
                                    ElseIf ResultDT.Columns.Item(ColumnArray(1) + "xFP").DataType.ToString() = "System.DateTime" Then
                                        SearchValue = Replace(ResultDT.Rows(I1 - 1).Item(ColumnArray(1) + "xFP").ToString, " 0:00:00", "")
                                        SearchValue = Replace(SearchValue, "/", "-")
                                    Else
                                        SearchValue = ResultDT.Rows(I1 - 1).Item(ColumnArray(1) + "xFP").ToString
                                    End If
                                    FD = Range(ColumnArray(1)).Find(SearchValue, Range(ColumnArray(1)), FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, IsUL)  '精确匹配/区分大小写
                                    YN = True
                                    If FD IsNot Nothing Then
                                        CI = CI + 1
                                        PY = FD.Row
                                        FieldArray.Add(FD.Address)
                                        If FD.HasFormula = False Then
                                            ValueArray.Add(FD.Value)
                                            PYCList.Add(False)
                                        Else
                                            ValueArray.Add(FD.Formula)
                                            PYCList.Add(True)
                                        End If
                                        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                        If FD.MergeCells Then
                                            FD.MergeArea.ClearContents()
                                        Else
                                            FD.ClearContents()
                                        End If
                                        AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                        ''''''''''''''''''''''字段不止主键一个判断
                                        For I = 1 To ColumnArray.Count - 1
                                            If Not Range(ColumnArray(I + 1)).Cells(PY - MRL, 0).Value Is Nothing Then
                                                If ResultDT.Columns.Item(ColumnArray(I + 1) + "xFP").DataType.ToString() = "System.Decimal" Then
                                                    SearchValue = ResultDT.Rows(I1 - 1).Item(ColumnArray(I + 1) + "xFP").ToString
                                                    If InStr(SearchValue, ".") > 0 Then
                                                        SearchValue = SearchValue.TrimEnd("0"c)
                                                        If Right(SearchValue, 1) = "." Then
                                                            SearchValue = Mid(SearchValue, 1, SearchValue.Length - 1)
                                                        End If
                                                    End If
                                                ElseIf ResultDT.Columns.Item(ColumnArray(I + 1) + "xFP").DataType.ToString() = "System.DateTime" Then
                                                    SearchValue = Replace(ResultDT.Rows(I1 - 1).Item(ColumnArray(I + 1) + "xFP").ToString, " 0:00:00", "")
                                                    SearchValue = Replace(SearchValue, "/", "-")
                                                Else
                                                    SearchValue = ResultDT.Rows(I1 - 1).Item(ColumnArray(I + 1) + "xFP").ToString()
                                                End If
                                                If IsUL Then
                                                    If Range(ColumnArray(I + 1)).Cells(PY - MRL, 0).Value.ToString = SearchValue Then
                                                    Else
                                                        YN = False
                                                        Exit For
                                                    End If
                                                Else
                                                    If Range(ColumnArray(I + 1)).Cells(PY - MRL, 0).Value.ToString.ToUpper = SearchValue.ToUpper Then
                                                    Else
                                                        YN = False
                                                        Exit For
                                                    End If
                                                End If

                                            Else
                                                YN = False
                                                Exit For
                                            End If
                                        Next
                                    Else
                                        YN = False
                                    End If
                                    If YN Then
                                        For I = 1 To ResultDT.Columns.Count
                                            FieldPart = Split(ResultDT.Columns.Item(I - 1).ColumnName, "x")
                                            FN = FieldPart(0)
                                            If FieldPart.Length = 2 Then
                                                If FieldPart(1) = "FN" Or FieldPart(1) = "FL" Then
                                                    If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                                        If IsProtect Then
                                                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                        End If
                                                        ''图片
                                                        If Me.ImgList.Contains(FieldPart(0)) And ResultDT.Rows(I1 - 1)(I - 1).GetType().ToString <> "System.Byte[]" Then
                                                            If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                                                If IsProtect Then
                                                                    ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                                End If
                                                                If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing AndAlso Not IsDBNull(ResultDT.Rows(I1 - 1)(I - 1)) Then
                                                                    ExcelView.GetLock()
                                                                    FileName = ResultDT.Rows(I1 - 1)(I - 1)
                                                                    Range(FieldPart(0)).Cells(PY - MRL, 0).Value = FileName
                                                                    Range(FieldPart(0)).Cells(PY - MRL, 0).NumberFormat = ";;;"
                                                                    ExcelView.ReleaseLock()
                                                                    FileImg(ExcelView.ActiveWorkbook, Me.Range, FieldPart(0), FieldPart(1), FileName, PY - MRL, Ds.Tables("SYS_IMAGE"), Me.TYPE, Me.IsWF, Me.WFEF, Me.IsProtect)
                                                                End If
                                                            End If
                                                        ElseIf Me.ImgList.Contains(FieldPart(0)) And ResultDT.Rows(I1 - 1)(I - 1).GetType().ToString = "System.Byte[]" Then
                                                            Dim base() As Byte = ResultDT.Rows(I1 - 1)(I - 1)
                                                            If base.Length > 1 Then
                                                                Dim ImgLeft As Double = Range(FieldPart(0)).Worksheet.WindowInfo.ColumnToPoints(Range(FieldPart(0)).Cells(PY - MRL, 0).Column) + 1.5
                                                                Dim ImgTop As Double = Range(FieldPart(0)).Worksheet.WindowInfo.RowToPoints(Range(FieldPart(0)).Cells(PY - MRL, 0).Row) + 1.5
                                                                Dim ImgWidth As Double = Range(FieldPart(0)).Width - 2
                                                                Dim ImgHeight As Double = Range(FieldPart(0)).Cells(PY - MRL, 0).Height - 2
                                                                If Range(FieldPart(0)).Cells(PY - MRL, 0).Value IsNot Nothing Then
                                                                    Dim ShapeName As String = Range(FieldPart(0)).Cells(PY - MRL, 0).Value.ToString
                                                                    If ExcelView.ActiveWorksheet.Shapes(ShapeName) IsNot Nothing Then
                                                                        ExcelView.ActiveWorksheet.Shapes(ShapeName).Delete()
                                                                    End If
                                                                End If
                                                                Try
                                                                    Dim NewImage As SpreadsheetGear.Shapes.IShape
                                                                    If TYPE <> "3" And FieldPart(1) = "FN" Then
                                                                        NewImage = Range(FieldPart(0)).Worksheet.Shapes.AddPicture(base, ImgLeft, ImgTop, ImgWidth, ImgHeight)
                                                                        NewImage.Locked = False
                                                                    Else
                                                                        NewImage = Range(FieldPart(0)).Worksheet.Shapes.AddPicture(base, ImgLeft, ImgTop, ImgWidth, ImgHeight)
                                                                    End If
                                                                    If IsProtect Then
                                                                        ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                                    End If
                                                                    NewImage.Name = System.Guid.NewGuid().ToString
                                                                    Range(FieldPart(0)).Cells(PY - MRL, 0).Value = NewImage.Name
                                                                    Range(FieldPart(0)).Cells(PY - MRL, 0).NumberFormat = ";;;"
                                                                    Dim ImgRow As DataRow = Ds.Tables("SYS_IMAGE").NewRow
                                                                    ImgRow("FILEID") = NewImage.Name
                                                                    ImgRow("FIELDNAME") = FieldPart(0)
                                                                    ImgRow("IMGDATA") = base
                                                                    Ds.Tables("SYS_IMAGE").Rows.Add(ImgRow)
                                                                Catch ex As Exception

                                                                End Try
                                                            End If

                                                        Else
                                                            Dim FmtCode As String
                                                            FmtCode = Range(FieldPart(0)).Cells(PY - MRL, 0).NumberFormat
                                                            If ResultDT.Columns(I - 1).DataType.ToString = "System.DateTime" Then
                                                                Range(FieldPart(0)).Cells(PY - MRL, 0).Value = Format(ResultDT.Rows(I1 - 1)(I - 1), "yyyy-MM-dd HH:mm:ss")
                                                            Else
                                                                Range(FieldPart(0)).Cells(PY - MRL, 0).Value = ResultDT.Rows(I1 - 1)(I - 1).ToString
                                                            End If
                                                            Range(FieldPart(0)).Cells(PY - MRL, 0).NumberFormat = FmtCode
                                                        End If

                                                    End If
                                                End If
                                                If FieldPart(1) = "CN" Or FieldPart(1) = "CL" Then
                                                    RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                                                    Dim XLC As Integer, DC As Integer
                                                    Dim FN1 As String, FN2 As String
                                                    If CI = 1 Then
                                                        RR = PY
                                                        ExcelView.GetLock()
                                                        ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A:A").NumberFormat = "@"
                                                        If I1 = 1 Then
                                                            XLC = ExcelView.ActiveWorkbook.Worksheets("XLLY").UsedRange.RowCount
                                                            If XLC = 1 Then
                                                                If ExcelView.ActiveWorkbook.Worksheets("XLLY").Cells(0, 0).Value Is Nothing Then
                                                                    XLC = 0
                                                                End If
                                                            End If
                                                            ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + 1)).Value = ""
                                                            ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + 1)).Interior.ColorIndex = 15
                                                        End If
                                                        XLC = ExcelView.ActiveWorkbook.Worksheets("XLLY").UsedRange.RowCount
                                                        If ResultDT.Rows(I1 - 1)(I - 1) IsNot Nothing Then
                                                            ExcelView.ActiveWorkbook.Worksheets("XLLY").Range("A" + CStr(XLC + 1)).Value = ResultDT.Rows(I1 - 1)(I - 1).ToString
                                                        End If
                                                        ExcelView.ReleaseLock()
                                                        If IsProtect Then
                                                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                        End If
                                                        If I1 = 1 Then
                                                            If Range(FieldPart(0)).HasValidation And ChangeAddress = "" Then
                                                                Range(FieldPart(0)).Validation.Delete()
                                                            End If
                                                            If Range(FieldPart(0)).Cells(PY - MRL, 0).HasValidation And ChangeAddress <> "" Then
                                                                Range(FieldPart(0)).Cells(PY - MRL, 0).Validation.Delete()
                                                            End If
                                                            If ChangeAddress <> "" And IsClearMatch Then
                                                                If Range(FieldPart(0)).Cells(Range(ChangeAddress).Row - MRL, 0).MergeCells Then
                                                                    Range(FieldPart(0)).Cells(Range(ChangeAddress).Row - MRL, 0).MergeArea.ClearContents()
                                                                Else
                                                                    Range(FieldPart(0)).Cells(Range(ChangeAddress).Row - MRL, 0).ClearContents()
                                                                End If
                                                            End If
                                                        End If
                                                        If Range(FieldPart(0)).Cells(PY - MRL, 0).HasValidation Then
                                                            FN1 = Replace(Range(FieldPart(0)).Cells(PY - MRL, 0).Validation.Formula1, "=", "")
                                                            DC = Range(FN1).Row
                                                        Else
                                                            DC = XLC
                                                        End If
                                                        If I1 = 1 Then
                                                            DC = DC - 1
                                                        End If
                                                        FN1 = FieldPart(0) + "_XLLY_" + CStr(PY - MRL)
                                                        FN2 = "=XLLY!$A$" + CStr(DC + 1) + ":$A$" + CStr(XLC + 1)
                                                        ExcelView.GetLock()
                                                        ExcelView.ActiveWorkbook.Names.Add(FN1, FN2)
                                                        ExcelView.ReleaseLock()
                                                    Else
                                                        FN1 = FieldPart(0) + "_XLLY_" + CStr(RR - MRL)
                                                    End If

                                                    ExcelView.GetLock()
                                                    If Range(FieldPart(0)).Cells(PY - MRL, 0).HasValidation Then
                                                        Range(FieldPart(0)).Cells(PY - MRL, 0).Validation.Delete()
                                                    End If
                                                    With Range(FieldPart(0)).Cells(PY - MRL, 0).Validation
                                                        If IsProtect Then
                                                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                                                        End If
                                                        If FieldPart(1) = "CN" Then
                                                            .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, "=" + FN1, "")
                                                            .ShowError = False
                                                        End If
                                                        If FieldPart(1) = "CL" Then
                                                            .Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Between, "=" + FN1, "")
                                                            .IgnoreBlank = False
                                                            .ErrorTitle = MsgT1
                                                            .ErrorMessage = Application.Current.Resources("C_Add027")
                                                        End If
                                                    End With
                                                    ExcelView.ReleaseLock()
                                                End If
                                                If FieldPart(1) = "MS" Or FieldPart(1) = "SS" Or FieldPart(1) = "SL" Then
                                                    If MultCombo Is Nothing Then
                                                        MultCombo = New Collection
                                                        MultComboValue = New Collection
                                                        MultComboType = New Collection
                                                        MultComboID = New Collection
                                                        MultComboSL = New Collection
                                                        MultComboMM = New Collection
                                                    End If
                                                    If MultCombo.Contains(FieldPart(0) + "|" + PY.ToString) Then
                                                        MultCombo.Remove(FieldPart(0) + "|" + PY.ToString)
                                                        MultComboValue.Remove(FieldPart(0) + "|" + PY.ToString)
                                                        MultComboType.Remove(FieldPart(0) + "|" + PY.ToString)
                                                        MultComboID.Remove(FieldPart(0) + "|" + PY.ToString)
                                                        MultComboMM.Remove(FieldPart(0) + "|" + PY.ToString)
                                                    End If
                                                    If MultComboSL.Contains(FID) Then
                                                        MultComboSL.Remove(FID)
                                                    End If
                                                    Dim ComboList As New List(Of Object)
                                                    Dim ComboStrList() As String
                                                    Dim IsCommon As Boolean = False
                                                    For I5 = 1 To ResultDT.Rows.Count
                                                        If ResultDT.Rows(I5 - 1)(I - 1) IsNot Nothing Then
                                                            If InStr(ResultDT.Rows(I5 - 1)(I - 1), "|") > 0 Then
                                                                If IsCommon = False Then
                                                                    IsCommon = True
                                                                    ComboStrList = Split(ResultDT.Rows(I5 - 1)(I - 1).ToString(), "|")
                                                                    For IComboStr = 1 To ComboStrList.Length - 1
                                                                        ComboList.Add(ComboStrList(IComboStr))
                                                                    Next
                                                                End If
                                                            Else
                                                                ComboList.Add(ResultDT.Rows(I5 - 1)(I - 1).ToString)
                                                            End If
                                                        End If
                                                    Next
                                                    MultCombo.Add(FieldPart(0) + "|" + PY.ToString, FieldPart(0) + "|" + PY.ToString)
                                                    MultComboValue.Add(ComboList, FieldPart(0) + "|" + PY.ToString)
                                                    MultComboType.Add(FieldPart(1), FieldPart(0) + "|" + PY.ToString)
                                                    MultComboID.Add(FID, FieldPart(0) + "|" + PY.ToString)
                                                    MultComboMM.Add(IsFillDetail, FieldPart(0) + "|" + PY.ToString)
                                                    If FieldPart(1) = "SL" Then
                                                        MultComboSL.Add(FieldPart(0), FID)
                                                    End If
                                                End If
                                            End If  'FieldPart.Length = 2
                                        Next
                                        ''还有一处返回Nothing的情况，就是定位单元格被隐藏，比如定位器在TabItem里面，当TabItem被设置为Visible=False时，它里面的单元格也就是隐藏状态
                                    End If
                                Loop Until FD Is Nothing
                            End If
                        End If
                        RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                        ''还原所有的公式
                        If IsProtect Then
                            ProtectExcel(False, ExcelView.ActiveWorkbook)
                        End If
                        For I = 1 To FieldArray.Count
                            If PYCList(I) = False Then
                                Range(FieldArray(I)).Cells(0, 0).Value = ValueArray(I)
                            Else
                                Range(FieldArray(I)).Cells(0, 0).Formula = ValueArray(I)
                            End If
                        Next
                        AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
                    Next
                    If ColumnArray.Count > 0 Then
                        ColumnArray.Clear()
                    Else
                        If RowList.Contains(FillTable) Then
                            Dim X As Integer = RowList(FillTable)
                            RowList.Remove(FillTable)
                            RowList.Add(X + ResultDT.Rows.Count, FillTable)
                        Else
                            RowList.Add(ResultDT.Rows.Count, FillTable)
                        End If

                    End If
                End If
            Else
                ChildErrorShow("E2032:" + FormulaName, TR.ErrMsg, ExecSQL)
                Return False
            End If
            ''自动排序
            If SortCol IsNot Nothing And IsFillDetail Then
                Dim SortList() As String = Split(SortCol, "|")

                If SortList.Length = 1 Then
                    Dim ShortArr() As String = Split(SortList(0), ",")
                    If ShortArr.Length = 2 Then
                        ExcelView.GetLock()
                        Dim sortkeyc = New SpreadsheetGear.SortKey(CInt(ShortArr(0)) - 1, CInt(ShortArr(1)), SortDataOption.TextAsNumbers)
                        Range(FillTable).Sort(SpreadsheetGear.SortOrientation.Rows, False, sortkeyc)
                        ExcelView.ReleaseLock()
                        SortYN = True
                    End If
                ElseIf SortList.Length = 2 Then
                    ExcelView.GetLock()
                    Dim ShortArr() As String = Split(SortList(0), ",")
                    Dim sortkeyc = New SpreadsheetGear.SortKey(CInt(ShortArr(0)) - 1, CInt(ShortArr(1)), SortDataOption.TextAsNumbers)
                    ShortArr = Split(SortList(1), ",")
                    Dim sortkeyc1 = New SpreadsheetGear.SortKey(CInt(ShortArr(0)) - 1, CInt(ShortArr(1)), SortDataOption.TextAsNumbers)
                    Range(FillTable).Sort(SpreadsheetGear.SortOrientation.Rows, False, sortkeyc, sortkeyc1)
                    ExcelView.ReleaseLock()
                    SortYN = True
                ElseIf SortList.Length = 3 Then
                    ExcelView.GetLock()
                    Dim ShortArr() As String = Split(SortList(0), ",")
                    Dim sortkeyc = New SpreadsheetGear.SortKey(CInt(ShortArr(0)) - 1, CInt(ShortArr(1)), SortDataOption.TextAsNumbers)
                    ShortArr = Split(SortList(1), ",")
                    Dim sortkeyc1 = New SpreadsheetGear.SortKey(CInt(ShortArr(0)) - 1, CInt(ShortArr(1)), SortDataOption.TextAsNumbers)
                    ShortArr = Split(SortList(2), ",")
                    Dim sortkeyc2 = New SpreadsheetGear.SortKey(CInt(ShortArr(0)) - 1, CInt(ShortArr(1)), SortDataOption.TextAsNumbers)
                    Range(FillTable).Sort(SpreadsheetGear.SortOrientation.Rows, False, sortkeyc, sortkeyc1, sortkeyc2)
                    ExcelView.ReleaseLock()
                    SortYN = True
                End If
            End If
            Events = False
            ExcelView.GetLock()
            ExcelView.ActiveWorkbookSet.Calculation = Calculation.Automatic
            ExcelView.ActiveWorkbookSet.CalculateFull()
            ExcelView.ReleaseLock()
            RemoveHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            MergeField(ExcelView.ActiveWorkbook, MbList)
            AddHandler ExcelView.RangeChanged, AddressOf ExcelView_RangeChanged
            SetHyperlink(SortYN)
            SetFileView()
            If IsProtect Then
                ProtectExcel(True, ExcelView.ActiveWorkbook)
            End If
            ''''临时表处理
            If VerID = 3 And IsTempTable Then
                ClearCmdB()
                CmdB.CommandText = "A"
                CmdB.CommandType = DbCommandType.Text
                CmdB.ExecuteType = DbExecuteType.Transaction
                For I = 1 To Ds.Tables("SYS_TABLE").Rows.Count
                    If Ds.Tables("SYS_TABLE").Rows(I - 1)("TEMPNAME") <> "" Then
                        Dim TI As New TransactionItem
                        TI.CommandText = "DROP TABLE " + Ds.Tables("SYS_TABLE").Rows(I - 1)("TEMPNAME")
                        TI.CommandType = DbCommandType.Text
                        CmdB.Transaction.Add(TI)
                    End If
                Next
                If CmdB.Transaction.Count > 0 Then
                    CmdB.Execute()
                End If
            End If
            If IsPreview Then
                B_PrintPreview_Click(B_PrintPreview, New System.Windows.RoutedEventArgs)
            End If
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock = True Then
                ExcelView.ReleaseLock()
            End If
            If InStr(ex.Message, "Invalid range reference") > 0 Then
                ChildErrorShow("E2034:" + FormulaName, "模板格式中不存在[" + FN + "]别名，请管理员重新保存管理数据表！", ExecSQL)
            ElseIf InStr(ex.Message, "Operation is not valid for a partial merged cell") > 0 Then
                ChildErrorShow("E2034:" + FormulaName, "明细表区域前后存在合并区域，请在管理数据表中指定此合并单元格地址。", "")
            Else
                ChildErrorShow("E2034:" + FormulaName, ex.Message, "")
            End If
            Return False
        End Try
        Return True
    End Function

End Class
