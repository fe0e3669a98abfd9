Imports C1.WPF
Imports SpreadsheetGear
Imports System.Data.Wpf.Sqlite
Imports System.Text.RegularExpressions

''' <summary>
''' Tables and fields made in the designer. The workbook names the cells of each: a field's name is
''' its FIELDNAME (F_n) and a detail table's name its TABLENAME (T_n), as ChildManage and ReportView
''' read them. A selected cell becomes a field of the template's main table, which the first field
''' creates; a selected block of two or more rows becomes a detail table (明细表), and a cell inside
''' a detail table a field of it, covering that column of the table. The rows, the data table and
''' its columns are made with the fixed columns and statements of the template import
''' (ChildOutput), and the workbook is stored with them, so names and rows stay together.
''' </summary>
Partial Public Class DesignView

    ''' <summary>
    ''' Runs Text as a reader on CmdB with the template's RID as @RID; Nothing, with the error in
    ''' Err, when it fails.
    ''' </summary>
    Private Function ReadTemp(ByRef Err As String, ByVal Text As String, ByVal ParamArray Params() As Object) As DataTable
        ClearCmdB()
        CmdB.CommandText = Text
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.Parameters.Clear()
        CmdB.Parameters.AddWithValue("@RID", RID)
        For I As Integer = 0 To Params.Length - 2 Step 2
            CmdB.Parameters.AddWithValue(Params(I), Params(I + 1))
        Next
        Dim Result As DbCommandExecuteResult = CmdB.Execute
        Err = Result.ErrMsg
        Return If(Err = "", Result.ReaderResult, Nothing)
    End Function

    ''' <summary>
    ''' A statement of a transaction that StoreDesign runs.
    ''' </summary>
    Private Function Statement(ByVal Text As String, ByVal ParamArray Params() As Object) As TransactionItem
        Dim T As New TransactionItem
        T.CommandText = Text
        T.CommandType = DbCommandType.Text
        For I As Integer = 0 To Params.Length - 2 Step 2
            T.Parameters.AddWithValue(Params(I), Params(I + 1))
        Next
        Return T
    End Function

    ''' <summary>
    ''' The workbook name of a field (F_) or table (T_) whose cells meet R, or Nothing.
    ''' </summary>
    Private Function NameAt(ByVal R As IRange, ByVal Prefix As String) As IName
        For Each N As IName In ExcelView.ActiveWorkbook.Names
            If Left(N.Name, 2) = Prefix AndAlso N.RefersToRange IsNot Nothing AndAlso N.RefersToRange.Worksheet Is R.Worksheet AndAlso N.RefersToRange.Intersect(R) IsNot Nothing Then Return N
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The next name of a kind (1 table T_n, 2 field F_n) that neither the database nor the
    ''' workbook uses yet.
    ''' </summary>
    Private Function NewName(ByVal Kind As Integer) As String
        Dim N As String = GetTFID(Kind, 1)
        If N = "" Then Return ""
        Dim I As Long = CLng(Mid(N, 3))
        Do While ExcelView.ActiveWorkbook.Names(Left(N, 2) & I) IsNot Nothing
            I += 1
        Loop
        Return Left(N, 2) & I
    End Function

    Private Sub AddAliasItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles AddAliasItem.Click
        Dim Msg As String = ""
        Dim Tables As DataTable = ReadTemp(Msg, "SELECT T.TID,T.TABLENAME,T.TABLETYPE,P.TEMPLATENAME FROM SYS_TEMPLATE P LEFT JOIN SYS_TABLE T ON T.RID=P.RID WHERE P.RID=@RID ORDER BY T.TABLETYPE,T.SEQ")
        If Tables Is Nothing Then
            C1MessageBox.Show(Msg, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        If Tables.Rows.Count = 0 Then Exit Sub
        Dim Sheet, Address As String
        Dim Detail As DataRow = Nothing
        Dim IsTable As Boolean
        ExcelView.GetLock()
        Try
            Dim R As IRange = ExcelView.RangeSelection
            Sheet = R.Worksheet.Name
            Address = R.Address
            ' A merged cell counts as one cell.
            IsTable = R.CellCount > 1 AndAlso Not (R.MergeCells AndAlso R.MergeArea.Address = Address)
            Dim TN As IName = NameAt(R, "T_")
            If TN IsNot Nothing Then Detail = Tables.Rows.FirstOrDefault(Function(T) T("TABLENAME") & "" = TN.Name AndAlso Val(T("TABLETYPE") & "") = 2)
            If InStr(Address, ",") > 0 Then
                Msg = "请选择一个单元格或一个区域！"
            ElseIf NameAt(R, "F_") IsNot Nothing Then
                Msg = "所选单元格已经定义了别名！"
            ElseIf Detail IsNot Nothing Then
                ' A field of the detail table covers the selected column over the table's rows.
                Dim TR As IRange = TN.RefersToRange
                If R.ColumnCount > 1 Then
                    Msg = "请选择明细表中的一列！"
                Else
                    Address = TR(0, R.Column - TR.Column).Address & ":" & TR(TR.RowCount - 1, R.Column - TR.Column).Address
                End If
                IsTable = False
            ElseIf TN IsNot Nothing Then
                Msg = "所选区域与其他表重叠！"
            ElseIf IsTable AndAlso R.RowCount < 2 Then
                Msg = "明细表不能少于两行！"
            End If
        Finally
            ExcelView.ReleaseLock()
        End Try
        If Msg <> "" Then
            C1MessageBox.Show(Msg, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim W As New C1Window, P As New Prompt
        P.W = W
        P.Type = 1
        If IsTable Then
            ' The alias the template import gives a detail table.
            P.BT = "明细表别名："
            P.NR = Tables.Rows(0)("TEMPLATENAME") & "_明细表" & (Tables.Rows.Where(Function(T) Val(T("TABLETYPE") & "") = 2).Count + 1)
        Else
            P.BT = "字段别名："
        End If
        AddHandler P.OKButton.Click, Sub()
                                         Dim Why As String = AddAlias(P.T_NR.Text.Trim, IsTable, Sheet, Address, Detail, Tables)
                                         If Why = "" Then
                                             W.Close()
                                         Else
                                             C1MessageBox.Show(Why, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                                         End If
                                     End Sub
        ShowChild(W, P, "添加别名")
    End Sub

    ''' <summary>
    ''' Stores the alias: a detail table on Sheet!Address, or a field there of Detail or, without
    ''' it, of the main table (made first when the template has none). "" when done, else why not.
    ''' </summary>
    Private Function AddAlias(ByVal A As String, ByVal IsTable As Boolean, ByVal Sheet As String, ByVal Address As String, ByVal Detail As DataRow, ByVal Tables As DataTable) As String
        ' The checks ChildManage makes when it saves an alias.
        If A = "" Then Return "别名不能为空！"
        Dim Items As New List(Of TransactionItem)
        Dim Names As New Dictionary(Of String, String)
        Dim TID, TN As String, Err As String = ""
        If IsTable Then
            Dim Same As DataTable = ReadTemp(Err, "SELECT TABLEALIAS FROM SYS_TABLE WHERE TABLEALIAS=@A", "@A", A)
            If Same Is Nothing Then Return Err
            If Same.Rows.Count > 0 Then Return "表别名不能重复！"
            TID = Guid.NewGuid.ToString
            TN = NewName(1)
            Items.Add(Statement("INSERT INTO SYS_TABLE(TID,RID,TABLENAME,TABLEALIAS,TABLESHEET,AREAADDRESS,TABLETYPE,SEQ) VALUES(@TID,@RID,@TABLENAME,@TABLEALIAS,@TABLESHEET,@AREAADDRESS,2,(SELECT COALESCE(MAX(SEQ),0)+10 FROM SYS_TABLE WHERE RID=@RID))",
                           "@TID", TID, "@RID", RID, "@TABLENAME", TN, "@TABLEALIAS", A, "@TABLESHEET", Sheet, "@AREAADDRESS", Address))
            Items.Add(Statement("CREATE TABLE " + TN + " (ID VARCHAR(50),SEQ INT)"))
            Names.Add(TN, "=" + Sheet + "!" + Address)
        Else
            If IsNumeric(Left(A, 1)) Then Return "别名首位不能为数字！"
            If Regex.Match(A, "^\w*$").Length = 0 Then Return "别名中不能包含符号！"
            If A = "填报人" Or A = "填报日期" Or A = "最后修改人" Or A = "最后修改日期" Or A = "ID" Then Return "字段别名不能使用【填报人、填报日期、最后修改日期、最后修改人、ID】！"
            If ChildManage.GetAliasKeyword(A) Then Return "保留关键字不能定义为字段别名！"
            Dim Main As DataRow = Tables.Rows.FirstOrDefault(Function(T) Val(T("TABLETYPE") & "") = 1)
            If Detail IsNot Nothing Then
                TID = Detail("TID") : TN = Detail("TABLENAME")
            ElseIf Main IsNot Nothing Then
                TID = Main("TID") : TN = Main("TABLENAME")
            Else
                ' The main table, named and made as the template import makes it.
                TID = Guid.NewGuid.ToString
                TN = NewName(1)
                Items.Add(Statement("INSERT INTO SYS_TABLE(TID,RID,TABLENAME,TABLEALIAS,TABLESHEET,AREAADDRESS,TABLETYPE,SEQ) VALUES(@TID,@RID,@TABLENAME,@TABLEALIAS,'','',1,10)",
                               "@TID", TID, "@RID", RID, "@TABLENAME", TN, "@TABLEALIAS", Tables.Rows(0)("TEMPLATENAME") & "_主表"))
                Items.Add(Statement("CREATE TABLE " + TN + " (" + MainTableColumns + ")"))
            End If
            Dim Same As DataTable = ReadTemp(Err, "SELECT FIELDALIAS FROM SYS_FIELD WHERE TID=@TID AND FIELDALIAS=@A", "@TID", TID, "@A", A)
            If Same Is Nothing Then Return Err
            If Same.Rows.Count > 0 Then Return "字段别名重复！"
            ' A new field is text of ChildManage's default length; ChildManage changes its type.
            Dim FN As String = NewName(2)
            Items.Add(Statement("INSERT INTO SYS_FIELD(FID,TID,FIELDNAME,FIELDALIAS,FIELDSHEET,FIELDADDRESS,FIELDLENGTH,DATATYPE,ISEDIT,SEQ) VALUES(@FID,@TID,@FIELDNAME,@FIELDALIAS,@FIELDSHEET,@FIELDADDRESS,255,'文本型',1,(SELECT COALESCE(MAX(SEQ),0)+10 FROM SYS_FIELD WHERE TID=@TID))",
                           "@FID", Guid.NewGuid.ToString, "@TID", TID, "@FIELDNAME", FN, "@FIELDALIAS", A, "@FIELDSHEET", Sheet, "@FIELDADDRESS", Address))
            Items.Add(Statement("ALTER TABLE " + TN + " ADD " + FN + " VARCHAR(255)"))
            Names.Add(FN, "=" + Sheet + "!" + Address)
        End If
        Return StoreDesign(Items, Sub()
                                      For Each N As KeyValuePair(Of String, String) In Names
                                          ExcelView.ActiveWorkbook.Names.Add(N.Key, N.Value)
                                      Next
                                  End Sub)
    End Function

    ''' <summary>
    ''' Makes Change to the workbook (under its lock), then runs Items with the workbook stored in
    ''' SYS_TEMPLATE.FILES, in one transaction. On an error the workbook is put back as it was;
    ''' once stored, Undo goes back no further, as the tables and fields match only this workbook.
    ''' "" when done, else the error.
    ''' </summary>
    Private Function StoreDesign(ByVal Items As List(Of TransactionItem), ByVal Change As Action) As String
        Snap()
        ClearCmdB()
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        For Each T As TransactionItem In Items
            CmdB.Transaction.Add(T)
        Next
        Try
            ExcelView.GetLock()
            Change()
            CmdB.Transaction.Add(Statement("UPDATE SYS_TEMPLATE SET FILES=@FILES WHERE RID=@RID", "@FILES", ExcelView.ActiveWorkbook.SaveToMemory(FileFormat.Excel8), "@RID", RID))
            ExcelView.ReleaseLock()
        Catch ex As Exception
            If ExcelView.ActiveWorkbookSet.HasLock Then ExcelView.ReleaseLock()
            StepBook(UndoList, New List(Of Byte()))
            Return ex.Message
        End Try
        Dim Result As DbCommandExecuteResult = CmdB.Execute
        If Result.ErrMsg <> "" Then StepBook(UndoList, New List(Of Byte())) Else UndoList.Clear()
        Return Result.ErrMsg
    End Function

    ''' <summary>
    ''' Deletes the alias at the selection, as ChildManage deletes a table or field: a detail table
    ''' when its whole area is selected (with its fields), else the field whose cells hold the
    ''' selected cell. Formulas, conditions, field formulas and the workflow that use it keep it.
    ''' </summary>
    Private Sub DelAliasItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles DelAliasItem.Click
        Dim Err As String = ""
        Dim Fields As DataTable = ReadTemp(Err, "SELECT T.TID,T.TABLENAME,T.TABLEALIAS,T.TABLETYPE,F.FID,F.FIELDNAME,F.FIELDALIAS FROM SYS_TABLE T LEFT JOIN SYS_FIELD F ON F.TID=T.TID WHERE T.RID=@RID")
        If Fields Is Nothing Then
            C1MessageBox.Show(Err, MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim Target As DataRow = Nothing, IsTable As Boolean
        ExcelView.GetLock()
        Try
            Dim R As IRange = ExcelView.RangeSelection
            Dim TN As IName = NameAt(R, "T_"), FN As IName = NameAt(R(0, 0), "F_")
            If TN IsNot Nothing AndAlso TN.RefersToRange.Address = R.Address Then
                Target = Fields.Rows.FirstOrDefault(Function(F) F("TABLENAME") & "" = TN.Name)
                IsTable = True
            ElseIf FN IsNot Nothing Then
                Target = Fields.Rows.FirstOrDefault(Function(F) F("FIELDNAME") & "" = FN.Name)
            End If
        Finally
            ExcelView.ReleaseLock()
        End Try
        If Target Is Nothing Then
            C1MessageBox.Show("所选单元格没有本模板的别名！", MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim Show As String = If(IsTable, Target("TABLEALIAS"), Target("FIELDALIAS"))
        C1MessageBox.Show("是否真的要删除[" + Show + "]？删除后" + If(IsTable, "表", "字段") + "和数据不能恢复！", MsgT1, C1MessageBoxButton.YesNo, C1MessageBoxIcon.Question,
                          Sub(A)
                              If A <> MessageBoxResult.Yes Then Exit Sub
                              Dim Why As String = DelAlias(Target, IsTable, Fields)
                              If Why <> "" Then C1MessageBox.Show(Why, MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                          End Sub)
    End Sub

    Private Function DelAlias(ByVal Target As DataRow, ByVal IsTable As Boolean, ByVal Fields As DataTable) As String
        Dim TN As String = Target("TABLENAME"), FN As String = If(IsTable, "", Target("FIELDNAME"))
        ' The references ChildManage looks for before it deletes a table or field.
        Dim Used As DataTable, Err As String = ""
        If IsTable Then
            Used = ReadTemp(Err, "SELECT FORMULANAME FROM SYS_FORMULA WHERE INSTR(FORMULACONTENT,@T)>0 OR INSTR(FORMULAWHERE,@T)>0 OR (FILLTABLE=@TN AND ISFILLDETAIL='1')", "@T", "[" + TN + "]", "@TN", TN)
        Else
            Used = ReadTemp(Err, "SELECT FORMULANAME FROM SYS_FORMULA WHERE INSTR(FORMULACONTENT,@TF)>0 OR INSTR(FORMULAWHERE,@TF)>0 " &
                            "UNION ALL SELECT TABLEALIAS FROM SYS_TABLE WHERE RID=@RID AND (INSTR(CUSTOMWHERE,@F)>0 OR INSTR(CUSTOMORDERBY,@F)>0) " &
                            "UNION ALL SELECT FIELDALIAS FROM SYS_VIEW_TABLEFIELD WHERE RID=@RID AND FIELDNAME<>@FN AND INSTR(FIELDFORMULA,@F)>0 " &
                            "UNION ALL SELECT TEMPLATENAME FROM SYS_TEMPLATE WHERE RID=@RID AND (INSTR(WORKFLOW,@FN || ',')>0 OR INSTR(WORKFLOW,@FN || '△')>0)",
                            "@TF", "[" + TN + "].[" + FN + "]", "@F", FN + " ", "@FN", FN)
        End If
        If Used Is Nothing Then Return Err
        If Used.Rows.Count > 0 Then Return "被以下公式、条件或工作流引用，不能删除：" + String.Join("、", Used.Rows.Select(Function(U) U(0) & ""))
        Dim Items As New List(Of TransactionItem)
        Dim Names As New List(Of String)
        If IsTable Then
            Dim TID As String = Target("TID")
            Items.Add(Statement("DELETE FROM SYS_FIELD_EV WHERE FID IN(SELECT FID FROM SYS_FIELD WHERE TID=@TID)", "@TID", TID))
            Items.Add(Statement("DELETE FROM SYS_TABLE WHERE TID=@TID", "@TID", TID))
            Items.Add(Statement("DELETE FROM SYS_FIELD WHERE TID=@TID", "@TID", TID))
            Items.Add(Statement("DROP TABLE " + TN))
            Names.Add(TN)
            Names.AddRange(Fields.Rows.Where(Function(F) F("TID") & "" = TID AndAlso F("FIELDNAME") & "" <> "").Select(Function(F) CStr(F("FIELDNAME"))))
        Else
            Items.Add(Statement("DELETE FROM SYS_FIELD_EV WHERE FID=@FID", "@FID", Target("FID")))
            Items.Add(Statement("DELETE FROM SYS_FIELD WHERE FID=@FID", "@FID", Target("FID")))
            ' The statement ChildManage uses where the database drops a column itself, as SQLite does.
            Items.Add(Statement("ALTER TABLE " + TN + " DROP COLUMN " + FN))
            Names.Add(FN)
        End If
        Return StoreDesign(Items, Sub()
                                      For Each N As String In Names
                                          If ExcelView.ActiveWorkbook.Names(N) IsNot Nothing Then ExcelView.ActiveWorkbook.Names(N).Delete()
                                      Next
                                  End Sub)
    End Function

End Class
