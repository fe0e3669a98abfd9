' Builds and refreshes the field-mapping parts of the formula designer: the button list, the list
' of linked tables, the fill and close field grids, the main list grid, and the enabled state of
' every editing control. Each query goes through the shared KBModule.CmdB, which is reset with
' ClearCmdB before its text, execute type and command type are set. GetTableList fills ListHas,
' and the Tag of its first item drives SetHXField and SetCDField, which load field rows into HX.
' HXList, CDList and TQList only write saved settings into rows already in HX or TQ, so
' SetHXField, SetCDField or SetTQField must run first for them to have any effect.
Imports C1.WPF.DataGrid
Imports System.Data.Wpf.Sqlite
Imports SpreadsheetGear
Imports SpreadsheetGear.Algorithms
Imports SpreadsheetGear.Windows
Imports SpreadsheetGear.Windows.Controls
Imports SpreadsheetGear.Windows.Printing
Imports System.ComponentModel.Design
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Imports System.IO
Imports System.Windows.Markup


#Region "公式设计"

Partial Public Class DesignFormula
    Inherits UserControl

    ''' <summary>
    ''' Adds one expanded child under C whose header is an icon next to the text LYMC and whose Tag
    ''' is LYBH.
    ''' </summary>
    Private Sub GroupOtherChild(C As C1.WPF.C1TreeViewItem, LYMC As String, LYBH As String)
        Dim ST As New StackPanel
        Dim IM As New Image
        Dim T2 As New TextBlock
        Dim FC1 As SolidColorBrush = Application.Current.Resources("Foreground2")
        Dim C2 As New C1.WPF.C1TreeViewItem
        ' GroupICO.png is the fallback icon; it is replaced below only when the first Ds(2) row
        ' with PID "-2" has an ICO of more than one byte.
        IM.Source = New BitmapImage(New Uri("/Image/GroupICO.png", UriKind.Relative))
        Dim DR = Ds(2).Rows.Where(Function(Row) Row("PID") = "-2")
        If DR.Count > 0 Then
            If DR(0)("ICO") IsNot Nothing Then
                Dim BT As New BitmapImage
                ' The ICO bytes are read as an encoded image through a MemoryStream; BeginInit and
                ' EndInit must bracket the StreamSource assignment for the BitmapImage to load it.
                Dim BY() As Byte = DR(0)("ICO")
                If BY.Length > 1 Then
                    BT.BeginInit()
                    BT.StreamSource = New IO.MemoryStream(BY)
                    BT.EndInit()
                    IM.Source = BT
                End If
            End If
        End If
        T2.Text = LYMC
        T2.Foreground = FC1
        T2.Margin = New Thickness(1, 0, 0, 0)
        ST.Children.Add(IM)
        ST.Children.Add(T2)
        ST.Orientation = Orientation.Horizontal
        C2.Header = ST
        C2.Tag = LYBH
        C2.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        C2.IsExpanded = True
        C.Items.Add(C2)
    End Sub

    ''' <summary>
    ''' 获取所有按钮
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetButton()
        ButtonList.Items.Clear()   '清空数组
        ' The workbook set is locked while the sheets and shapes are walked; the lock is released
        ' at the end of the method after the formula rows are added.
        EW.WorkbookSet.GetLock()
        ' Both loops count from 1 and index with i - 1 and K - 1 because Worksheets and Shapes are
        ' indexed from zero.
        For i As Integer = 1 To EW.Worksheets.Count()
            For K As Integer = 1 To EW.Worksheets(i - 1).Shapes.Count()
                ' Only shapes whose FormControlType is 1 or 6 are listed, by their shape name.
                If EW.Worksheets(i - 1).Shapes(K - 1).FormControlType = 1 Or EW.Worksheets(i - 1).Shapes(K - 1).FormControlType = 6 Then
                    ButtonList.Items.Add(EW.Worksheets(i - 1).Shapes(K - 1).Name)
                End If
            Next
        Next
        ' When no sheet has a matching shape, "Button 1" is added so the list is never empty.
        If ButtonList.Items.Count = 0 Then
            ButtonList.Items.Add("Button 1")
        End If
        '子表单
        If KBModule.VerID = 3 Then
            For i As Integer = 1 To Ds(0).Rows.Count
                ' When VerID is 3, each Ds(0) row with FORMULATYPE 5 adds its FORMULANAME with the
                ' suffix 添加, after the sheet buttons.
                If Ds(0).Rows(i - 1)("FORMULATYPE") = 5 Then
                    ButtonList.Items.Add(Ds(0).Rows(i - 1)("FORMULANAME") + "添加")
                End If
            Next
        End If
        EW.WorkbookSet.ReleaseLock()

    End Sub
    Private Sub GetFormulaCount()
        ' Shows the number of rows in Ds(0) as the formula count.
        T_Count.Text = "共： " + Ds(0).Rows.Count.ToString + " 条公式"
    End Sub

    ''' <summary>
    ''' 设置控件是否可以设置
    ''' </summary>
    ''' <param name="E"></param>
    ''' <remarks></remarks>
    Private Sub SetYesNo(E As Boolean)
        T_Name.IsEnabled = E
        T_Remark.IsEnabled = E
        T_Seq.IsEnabled = E
        IsEnable.IsEnabled = E
        IsShare.IsEnabled = E
        IsSQL.IsEnabled = E
        FormulaType1.IsEnabled = E
        FormulaType2.IsEnabled = E
        FormulaType3.IsEnabled = E
        FormulaType4.IsEnabled = E
        FormulaType5.IsEnabled = E
        FormulaType6.IsEnabled = E
        FormulaType8.IsEnabled = E
        ExecAdd.IsEnabled = E
        ExecEdit.IsEnabled = E
        ExecChange.IsEnabled = E
        ExecView.IsEnabled = E
        ExecManage.IsEnabled = E
        ExecSave.IsEnabled = E
        ExecSave1.IsEnabled = E
        ExecSave2.IsEnabled = E
        ExecDel.IsEnabled = E  '删除
        ExecSub.IsEnabled = E '子表
        ExecBack.IsEnabled = E
        ButtonList.IsEnabled = E
        IsFlow.IsEnabled = E
        T_Nodes.IsEnabled = E
        FormulaContent.IsEnabled = E
        FormulaWhere.IsEnabled = E
        T_FillTable.IsEnabled = E
        FillListTable.IsEnabled = E
        T_FillListTable.IsEnabled = E
        DeleteRow.IsEnabled = E
        IsClearAll.IsEnabled = E
        IsClearFill.IsEnabled = E
        IsDistinct.IsEnabled = E
        IsPreview.IsEnabled = E
        IsLock.IsEnabled = E
        IsPC.IsEnabled = E
        IsUL.IsEnabled = E
        T_ColumnSort.IsEnabled = E
        IsProcedure.IsEnabled = E
        IsTP.IsEnabled = E
        T_Top.IsEnabled = E
        R_DM.IsEnabled = E
        R_DR.IsEnabled = E
        IsGroup.IsEnabled = E
        MergeSingle.IsEnabled = E
        ' FillListTable.IsEnabled was just set to E, so this reduces to E and the check state;
        ' IsChecked is a nullable Boolean, so an unset (Nothing) state fails the = True test and
        ' ISSingle is disabled.
        If (E And FillListTable.IsEnabled And FillListTable.IsChecked) = True Then
            ISSingle.IsEnabled = True
        Else
            ISSingle.IsEnabled = False
        End If
        C_ListType.IsEnabled = E
        C_ListSet.IsEnabled = E
        TreeTemp.IsEnabled = E
        TreeTable.IsEnabled = E
        TreeLocal.IsEnabled = E
        TreeOther.IsEnabled = E
        ListHas.IsEnabled = E
        ListNot.IsEnabled = E
        B_Move1.IsEnabled = E
        B_Move2.IsEnabled = E
        B_Move3.IsEnabled = E
        B_Move4.IsEnabled = E
        B_SQL.IsEnabled = E
        B_Alias.IsEnabled = E
        B_AddList.IsEnabled = E
        B_DelList.IsEnabled = E
        B_Up.IsEnabled = E
        B_Down.IsEnabled = E
        B_0.IsEnabled = E
        B_1.IsEnabled = E
        B_2.IsEnabled = E
        B_3.IsEnabled = E
        B_4.IsEnabled = E
        B_5.IsEnabled = E
        B_6.IsEnabled = E
        B_7.IsEnabled = E
        B_8.IsEnabled = E
        B_9.IsEnabled = E
        B_10.IsEnabled = E
        B_11.IsEnabled = E
        B_12.IsEnabled = E
        B_13.IsEnabled = E
        B_14.IsEnabled = E
        B_15.IsEnabled = E
        ListGrid.IsEnabled = E
        LB_FormulaWhere.IsEnabled = E
        TQ_FieldList.IsEnabled = E
        TQ_FormulaWhere.IsEnabled = E
        HX_FieldList.IsEnabled = E
        HX_FormulaWhere.IsEnabled = E
        CD_FieldList.IsEnabled = E
        SC_FormulaWhere.IsEnabled = E
    End Sub

    ''' <summary>
    ''' Returns False without a message when the query fails; on success ListHas is rebuilt in FTID
    ''' order.
    ''' </summary>
    Private Function GetTableList() As Boolean
        ListHas.Items.Clear()
        KBModule.ClearCmdB()
        ' The formula id comes from T_Name.Tag, and single quotes are doubled so the value stays
        ' inside the quoted literal.
        KBModule.CmdB.CommandText = "SELECT TABLEALIAS,TABLENAME FROM SYS_FORMULA_TABLE WHERE FID='" + Replace(CStr(T_Name.Tag), "'", "''") + "' ORDER BY FTID"
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        KBModule.CmdB.CommandType = DbCommandType.Text
        Dim CR As DbCommandExecuteResult = KBModule.CmdB.Execute()
        If CR.ErrMsg = "" Then
            For i As Integer = 1 To CR.ReaderResult.Rows.Count
                Dim LT As New ListBoxItem()
                LT.Content = CR.ReaderResult.Rows(i - 1)("TABLEALIAS").ToString
                ' The Tag keeps TABLENAME, which SetHXField and SetCDField later split on "|" to
                ' find the table id.
                LT.Tag = CR.ReaderResult.Rows(i - 1)("TABLENAME").ToString
                ListHas.Items.Add(LT)
            Next
            CR.ReaderResult = Nothing
            GC.Collect()
            Return True
        Else
            Return False
        End If
    End Function
    '获取填入项目的列，以表体设置为准
    Private Function SetTQField() As Boolean
        KBModule.ClearCmdB()
        ' SOURCEFIELD, FILLTYPE, FIELDLOCK and SORTTYPE are returned as constant defaults for
        ' every field; TQList later overwrites them for fields that have saved settings.
        KBModule.CmdB.CommandText = "SELECT '' AS SOURCEFIELD,'填入值' AS FILLTYPE,0 AS FIELDLOCK,'无' AS SORTTYPE,FIELDALIAS,FIELDNAME FROM SYS_VIEW_TABLEFIELD WHERE TABLENAME ='" + Replace(CStr(T_FillTable.SelectedItem.TAG), "'", "''") + "' ORDER BY SEQ"
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        KBModule.CmdB.CommandType = DbCommandType.Text
        Dim CR As DbCommandExecuteResult = KBModule.CmdB.Execute()
        If CR.ErrMsg = "" Then
            TQ = CR.ReaderResult
            CR.ReaderResult = Nothing
            GC.Collect()
            ' The grid is bound to a list copy of the rows, so changes to TQ's row order show only
            ' after the grid is bound again, as TQList does.
            TQ_FieldList.ItemsSource = TQ.Rows.ToList
            TQ_FieldList.SelectedIndex = 0
            Return True
        Else
            C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 + "E4037")
            Return False
        End If
    End Function
    '设置填入列表,type表示基础 1 修改 2 编写 3  Web
    Private Function SetHXField(Type As Integer) As Boolean
        ' In mode 2 with no linked tables, the previous HX rows are cleared and the grid unbound
        ' instead of querying.
        If Type = 2 And HX IsNot Nothing And ListHas.Items.Count = 0 Then
            HX.Rows.Clear()
            HX_FieldList.ItemsSource = Nothing
            Return True
        End If
        If ListHas.Items.Count = 0 Then Return True
        Dim TABLES() As String
        Dim StrTable As String = ""
        ' Only the first linked table is used; its Tag is split on "|" and the first part is
        ' checked for a ".dbu" ending.
        TABLES = Split(ListHas.Items(0).Tag, "|")
        Dim TmpDbu As String = Right(TABLES(0), 4)
        StrTable = TABLES(0).Replace(".dbu", "")
        KBModule.ClearCmdB()
        If TmpDbu = ".dbu" Then
            ' For a ".dbu" id the columns come from the server catalog: "1234.dbu" gives StrTable
            ' "1234" and Val gives 1234 as the object id, while a non-numeric text gives 0 and so
            ' matches no table.
            KBModule.CmdB.CommandText = " SELECT '' AS SOURCEFIELD,'填入值' AS FILLTYPE,C.NAME AS FIELDNAME,C.NAME AS FIELDALIAS FROM SYS.COLUMNS C,SYS.TABLES V WHERE C.OBJECT_ID=" + Val(StrTable).ToString + " AND C.OBJECT_ID=V.OBJECT_ID ORDER BY COLUMN_ID"
        Else
            KBModule.CmdB.CommandText = "SELECT '' AS SOURCEFIELD,'填入值' AS FILLTYPE,FIELDALIAS,FIELDNAME FROM SYS_VIEW_TABLEFIELD WHERE TID ='" + Replace(TABLES(0).ToString, "'", "''") + "' ORDER BY SEQ"
        End If
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        KBModule.CmdB.CommandType = DbCommandType.Text
        Dim CR As DbCommandExecuteResult = KBModule.CmdB.Execute()
        If CR.ErrMsg = "" Then
            HX = CR.ReaderResult
            CR.ReaderResult = Nothing
            GC.Collect()
            HX_FieldList.ItemsSource = HX.Rows
            ' After binding, the last column of HX_FieldList is removed, so every successful load
            ' drops the grid's final column.
            HX_FieldList.Columns.RemoveAt(HX_FieldList.Columns.Count - 1)
            HX_FieldList.SelectedIndex = 0
            Return True
        Else
            C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 + "E4032")
            Return False
        End If
    End Function
    '设置关闭的填入
    Private Sub SetCDField(Type As Integer)
        ' Unlike SetHXField, mode 2 here clears HX and binds the empty rows whenever HX exists,
        ' even when tables are linked.
        If Type = 2 And HX IsNot Nothing Then
            HX.Rows.Clear()
            CD_FieldList.ItemsSource = HX.Rows
            Return
        End If
        If ListHas.Items.Count = 0 Then Return
        Dim TABLES() As String
        TABLES = Split(ListHas.Items(0).Tag, "|")
        KBModule.ClearCmdB()
        ' This uses the same query as the non-".dbu" branch of SetHXField and replaces HX, which
        ' HX_FieldList may also be showing.
        KBModule.CmdB.CommandText = "SELECT '' AS SOURCEFIELD,'填入值' AS FILLTYPE,FIELDALIAS,FIELDNAME FROM SYS_VIEW_TABLEFIELD WHERE TID ='" + Replace(TABLES(0).ToString, "'", "''") + "' ORDER BY SEQ"
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        KBModule.CmdB.CommandType = DbCommandType.Text
        Dim CR As DbCommandExecuteResult = KBModule.CmdB.Execute()
        If CR.ErrMsg = "" Then
            HX = CR.ReaderResult
            CR.ReaderResult = Nothing
            CR = Nothing
            GC.Collect()
            CD_FieldList.ItemsSource = HX.Rows
            CD_FieldList.SelectedIndex = 0
        Else
            C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 + "E4033")
        End If
    End Sub
    '获取填入列表的设置
    Private Function HXList(FID As String) As Boolean
        ' Returns True without querying when HX has not been loaded, since there are no rows to
        ' write into.
        If HX IsNot Nothing Then
            KBModule.ClearCmdB()
            KBModule.CmdB.CommandText = "SELECT * FROM SYS_FORMULA_FILL WHERE FID='" + Replace(FID, "'", "''") + "'ORDER BY ID ASC"
            KBModule.CmdB.ExecuteType = DbExecuteType.Reader
            KBModule.CmdB.CommandType = DbCommandType.Text
            Dim CR As DbCommandExecuteResult = KBModule.CmdB.Execute()
            If CR.ErrMsg = "" Then
                For i As Integer = 1 To CR.ReaderResult.Rows.Count
                    For K As Integer = 1 To HX.Rows.Count
                        ' Each saved fill row is matched to the first HX row with the same field
                        ' name, and only SOURCEFIELD takes the saved SOURCEALIAS; saved rows with
                        ' no matching field are ignored.
                        If CR.ReaderResult.Rows(i - 1)("FILLFIELD") = HX.Rows(K - 1)("FIELDNAME") Then
                            HX.Rows(K - 1)("SOURCEFIELD") = CR.ReaderResult.Rows(i - 1)("SOURCEALIAS")
                            Exit For
                        End If
                    Next
                Next
                CR.ReaderResult = Nothing
                CR = Nothing
                GC.Collect()
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If

    End Function
    '获取填入的清单设置,
    Private Function TQList(FID As String) As Boolean
        KBModule.ClearCmdB()
        ' Rows are read in descending ID order so that moving each match to the top leaves the
        ' matched fields in ascending ID order.
        KBModule.CmdB.CommandText = "SELECT * FROM SYS_FORMULA_FILL WHERE FID='" + Replace(FID, "'", "''") + "'ORDER BY ID DESC"
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        KBModule.CmdB.CommandType = DbCommandType.Text
        Dim CR As DbCommandExecuteResult = KBModule.CmdB.Execute()
        ' ListGrid is unbound before the fill settings are read.
        ListGrid.ItemsSource = Nothing
        If CR.ErrMsg = "" Then
            For i As Integer = 1 To CR.ReaderResult.Rows.Count
                If TQ IsNot Nothing Then
                    For K As Integer = 1 To TQ.Rows.Count
                        ' A matching TQ row takes the saved source alias, fill type, lock flag and
                        ' order, then moves to the top; for saved IDs 5 (field B) and 3 (field A),
                        ' B moves up first and then A, giving A, B and then the unmatched fields
                        ' in their field order.
                        If CR.ReaderResult.Rows(i - 1)("FILLFIELD") = TQ.Rows(K - 1)("FIELDNAME") Then
                            TQ.Rows(K - 1)("SOURCEFIELD") = CR.ReaderResult.Rows(i - 1)("SOURCEALIAS")
                            TQ.Rows(K - 1)("FILLTYPE") = CR.ReaderResult.Rows(i - 1)("FILLTYPE")
                            TQ.Rows(K - 1)("FIELDLOCK") = CR.ReaderResult.Rows(i - 1)("ISLOCK")
                            TQ.Rows(K - 1)("SORTTYPE") = CR.ReaderResult.Rows(i - 1)("ORDERBY")
                            Dim DR = TQ.Rows(K - 1)
                            TQ.Rows.RemoveAt(K - 1)
                            TQ.Rows.Insert(0, DR)
                            Exit For
                        End If
                    Next
                End If
            Next
            If TQ IsNot Nothing Then
                ' Setting ItemsSource to Nothing first, then to a new list, makes the grid show
                ' the reordered rows.
                TQ_FieldList.ItemsSource = Nothing
                TQ_FieldList.ItemsSource = TQ.Rows.ToList
            End If
            Return True
        Else

            C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 + "E4028")
            Return False
        End If
    End Function
    '获取关闭的清单设置
    Private Function CDList(FID As String) As Boolean
        ' Same overlay as HXList, but a failed query shows a message; when HX is not loaded, the
        ' method falls through and returns True.
        If HX IsNot Nothing Then
            KBModule.ClearCmdB()
            KBModule.CmdB.CommandText = "SELECT * FROM SYS_FORMULA_FILL WHERE FID='" + Replace(FID, "'", "''") + "'ORDER BY ID ASC"
            KBModule.CmdB.ExecuteType = DbExecuteType.Reader
            KBModule.CmdB.CommandType = DbCommandType.Text
            Dim CR As DbCommandExecuteResult = KBModule.CmdB.Execute()
            If CR.ErrMsg = "" Then
                For i As Integer = 1 To CR.ReaderResult.Rows.Count
                    For K As Integer = 1 To HX.Rows.Count
                        If CR.ReaderResult.Rows(i - 1)("FILLFIELD") = HX.Rows(K - 1)("FIELDNAME") Then
                            HX.Rows(K - 1)("SOURCEFIELD") = CR.ReaderResult.Rows(i - 1)("SOURCEALIAS")
                            Exit For
                        End If
                    Next
                Next
                CR.ReaderResult = Nothing
                CR = Nothing
                GC.Collect()
                Return True
            Else
                C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 + "E4030")
                Return False
            End If
        End If
        Return True
    End Function
    '主列表的行显示
    Private Function FillList(FID As String) As Boolean
        KBModule.ClearCmdB()
        ' RAP is returned as a constant ">" and ORDERBY is aliased to SORTTYPE so the rows fit the
        ' columns ListGrid binds to.
        KBModule.CmdB.CommandText = "SELECT ID,RID,FID,SOURCE,SOURCEALIAS,'>' AS RAP,FILLFIELD,CHAGEFIELD,HIDEFIELD,DEFAULTRETURN,ISBOOL,ISIMAGE,FIELDFORMAT,ORDERBY AS SORTTYPE FROM SYS_FORMULA_LIST WHERE FID='" + Replace(FID, "'", "''") + "' ORDER BY ID ASC"

        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        KBModule.CmdB.CommandType = DbCommandType.Text
        Dim CR As DbCommandExecuteResult = KBModule.CmdB.Execute()
        ListGrid.ItemsSource = Nothing
        If CR.ErrMsg = "" Then
            ' F keeps the loaded rows, and ListGrid is bound directly to F.Rows, so grid edits
            ' change F.
            F = CR.ReaderResult
            CR.ReaderResult = Nothing
            GC.Collect()
            ' A formula with no saved list rows gets ten blank mapping rows with the defaults a new row starts with.
            If F.Rows.Count = 0 Then

                ListGrid.ItemsSource = Nothing
                For tN As Integer = 1 To 10
                    ' Each blank row has its own Try, so a failure on one row shows a message and
                    ' the loop still tries the remaining rows.
                    Try
                        Dim DT2 As DataRow = F.NewRow
                        DT2("SOURCE") = ""
                        DT2("SOURCEALIAS") = ""
                        DT2("RAP") = ">"                        'rap表示数据库数据隐藏的字段
                        DT2("FILLFIELD") = ""           '数据对应的字段
                        DT2("CHAGEFIELD") = False
                        DT2("HIDEFIELD") = False
                        ' A new row starts with only DEFAULTRETURN set to True; the other flags
                        ' start as False and SORTTYPE as "0".
                        DT2("DEFAULTRETURN") = True
                        DT2("ISBOOL") = False
                        DT2("ISIMAGE") = False
                        DT2("FIELDFORMAT") = ""
                        DT2("SORTTYPE") = "0"
                        F.Rows.Add(DT2)
                    Catch ex As Exception
                        C1.WPF.C1MessageBox.Show(ex.Message, MsgT3 + "E4045")
                    End Try
                Next  '添加10行空数据
                ListGrid.ItemsSource = F.Rows
            Else
                ListGrid.ItemsSource = F.Rows
            End If




            ' When VerID is 3, LoadTypeDB and LoadType run after ListGrid is bound, in that order.
            If KBModule.VerID = 3 Then
                LoadTypeDB()
                LoadType()
            End If

            Return True
        Else

            C1.WPF.C1MessageBox.Show(CR.ErrMsg, MsgT3 + "E4027")
            Return False
        End If
    End Function

End Class

#End Region
