Imports System.Windows
Imports System.Data.Wpf.Sqlite

Partial Public Class Report
    Inherits System.Windows.Controls.Page

    '变量定义

    Private Function BuildingPurview(ByVal RID As String) As Boolean

        '先灰掉所有按钮
        Dim ChildView As Object = GridQY.Children(0)
        ' GridQY's first child is the view being secured, and its Tag string selects how. For
        ' "DATA", every action button, separator and menu item is switched off first. The
        ' permission rows read below can only switch controls back on. If no row matches, the view
        ' stays fully locked.
        If ChildView.Tag = "DATA" Then
            Dim dv As SCDataView = ChildView
            dv.B_Add.IsEnabled = False
            dv.B_Edit.IsEnabled = False
            dv.B_Del.IsEnabled = False
            dv.B_View.IsEnabled = False
            dv.B_EXTEND.IsEnabled = False
            dv.S3.Visibility = Windows.Visibility.Collapsed
            dv.S4.Visibility = Windows.Visibility.Collapsed
            dv.ExcelOutItem.Visibility = Windows.Visibility.Collapsed
            dv.ExcelInItem.Visibility = Windows.Visibility.Collapsed
            dv.ManuaUnlLock.Visibility = Windows.Visibility.Collapsed
            dv.ManualLock.Visibility = Windows.Visibility.Collapsed
        End If

        '先读取权限
        Try
            ' The query collects purview rows stored for the current user directly, or for any
            ' group linked to the user in SYS_USERS_LINK, limited to this RID and ordered by PID.
            ' Several rows can apply, and the loop merges them into one result.
            KBModule.ClearCmdB()
            CmdB.CommandText = "SELECT * FROM SYS_PURVIEW WHERE (UUID='" & KBModule.UUID & "' OR UUID IN (SELECT UGID FROM SYS_USERS_LINK WHERE UUID='" & KBModule.UUID & "')) AND RID='" & RID & "' ORDER BY PID ASC"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim CER As DbCommandExecuteResult
            CER = CmdB.Execute()
            ' An empty ErrMsg is the only success test. Any other text is shown to the user as
            ' error E3025.
            If CER.ErrMsg = "" Then
                ' The best levels so far start at 5, above every level compared here, so the first
                ' row below 5 always wins. A later row replaces it only with a strictly lower
                ' level. By the comments below, lower means wider scope. Example: edit levels 3,
                ' 1, 2 in row order give EditPur 3, then 1, and the 2 is ignored.
                Dim View As Integer = 5
                Dim Edit As Integer = 5
                Dim Del As Integer = 5
                For i = 1 To CER.ReaderResult.Rows.Count
                    If ChildView.Tag = "DATA" Then
                        Dim dv As SCDataView = ChildView
                        ' Any matching row at all enables B_EXTEND, whatever its other columns
                        ' hold.
                        dv.B_EXTEND.IsEnabled = True
                        ' The Boolean flags here (add, export, import, lock and unlock) merge as
                        ' OR. One true row turns the control on, and no later row turns it off
                        ' again.
                        If CER.ReaderResult.Rows(i - 1).Item("REPORTADD") Then
                            dv.B_Add.IsEnabled = True
                        End If
                        ' Editing needs a level both lower than the best so far and below 4, so a
                        ' level of 4 or more never enables B_Edit. EditPur keeps the merged level
                        ' in a class field for use outside this method.
                        If KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTEDIT")) < Edit AndAlso KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTEDIT")) < 4 Then
                            dv.B_Edit.IsEnabled = True
                            EditPur = KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTEDIT"))
                            Edit = EditPur
                        End If
                        ' Delete permission follows the same rule as edit. The lowest level below
                        ' 4 is kept in DelPur.
                        If KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTDEL")) < Del AndAlso KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTDEL")) < 4 Then
                            dv.B_Del.IsEnabled = True
                            DelPur = KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTDEL"))
                            Del = DelPur
                        End If
                        ' The lowest view level becomes ViewPur, the WHERE fragment that
                        ' BuildingSQLView places right after "Where". Example: rows with
                        ' REPORTVIEW 3 then 1 first give "CUID='<user>'", then 1 < 3 replaces it
                        ' with "CDID='<dept>'". A level of 4 lowers View but leaves ViewPur and
                        ' B_View untouched.
                        If KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTVIEW")) < View Then
                            View = KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTVIEW"))
                            '全部
                            If KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTVIEW")) = 0 Then
                                ' "1=1" is always true, so the whole table is visible.
                                ViewPur = "1=1"
                                dv.B_View.IsEnabled = True
                                '本部门
                            ElseIf KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTVIEW")) = 1 Then
                                ViewPur = "CDID='" + KBModule.UserDeptID + "'"
                                dv.B_View.IsEnabled = True
                                '下属
                            ElseIf KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTVIEW")) = 2 Then
                                ' For the one department ID compared here, subordinate scope
                                ' widens to all rows. Otherwise LowerDeptID is inserted unchanged
                                ' inside IN (...), so it must already be a comma-separated list of
                                ' quoted IDs.
                                If KBModule.UserDeptID = "91c8f637-37a4-4117-992a-d5c425418cd8" Then
                                    ViewPur = "1=1"
                                Else
                                    ViewPur = "CDID IN (" & KBModule.LowerDeptID & ")"
                                End If
                                dv.B_View.IsEnabled = True
                                '个人
                            ElseIf KBModule.GetPurviewInt(CER.ReaderResult.Rows(i - 1).Item("REPORTVIEW")) = 3 Then
                                ViewPur = "CUID='" + KBModule.UUID + "'"
                                dv.B_View.IsEnabled = True
                            End If
                        End If
                        ' The S3 separator is shown when either export or import is allowed. Each
                        ' menu item shows only for its own flag.
                        If CER.ReaderResult.Rows(i - 1).Item("BATCHEXPORT") Then
                            dv.S3.Visibility = Windows.Visibility.Visible
                            dv.ExcelOutItem.Visibility = Windows.Visibility.Visible
                        End If
                        If CER.ReaderResult.Rows(i - 1).Item("BULKIMPORT") Then
                            dv.S3.Visibility = Windows.Visibility.Visible
                            dv.ExcelInItem.Visibility = Windows.Visibility.Visible
                        End If
                        ' The S4 separator follows the same rule for the manual unlock and lock
                        ' items.
                        If CER.ReaderResult.Rows(i - 1).Item("REPORTUNLOCK") Then
                            dv.S4.Visibility = Windows.Visibility.Visible
                            dv.ManuaUnlLock.Visibility = Windows.Visibility.Visible
                        End If
                        If CER.ReaderResult.Rows(i - 1).Item("REPORTISLOCK") Then
                            dv.S4.Visibility = Windows.Visibility.Visible
                            dv.ManualLock.Visibility = Windows.Visibility.Visible
                        End If
                    ElseIf ChildView.Tag = "OLAP" Then
                        ' For an OLAP view, B_Out is found by name in the logical tree. It is
                        ' collapsed by any row whose REPORTOUT is False, and nothing here shows it
                        ' again. So one False row hides it even if another row is True.
                        Dim dv As SCOlapView = ChildView
                        If CER.ReaderResult.Rows(i - 1).Item("REPORTOUT") = False Then
                            CType(LogicalTreeHelper.FindLogicalNode(dv, "B_Out"), Button).Visibility = Windows.Visibility.Collapsed
                        End If
                    ElseIf ChildView.Tag = "CHART" Then
                        ' The chart view works the opposite way. Any row with REPORTOUT True shows
                        ' B_Output, and this method never collapses it.
                        Dim dv As SCChartView = ChildView
                        If CER.ReaderResult.Rows(i - 1).Item("REPORTOUT") = True Then
                            dv.B_Output.Visibility = Windows.Visibility.Visible
                        End If
                    End If
                Next
            Else
                ' ILC is set before the message box on both failure paths. The function then
                ' returns False, and no further controls are enabled.
                ILC = True
                C1.WPF.C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3 & "E3025", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error) '获取权限信息失败！
                Return False
            End If
            ' The reader result is released before the forced collection.
            CER.ReaderResult = Nothing
            CER = Nothing
            GC.Collect()
        Catch ex As Exception
            ' Any exception while reading or applying rows ends with error E3026. Controls already
            ' enabled by earlier rows stay enabled.
            ILC = True
            C1.WPF.C1MessageBox.Show(ex.Message, KBModule.MsgT3 & "E3026", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error) '在授予权限的时候发生错误：
            Return False
        End Try
        ' True is returned even when no purview row matched. The data view's buttons then stay
        ' disabled.
        Return True
    End Function

    ''' <summary>
    ''' Builds and runs the SELECT for either the main list (empty TID) or one detail table (TID
    ''' set, rows of master ID only). It then hands the query to DataListView and calls DataGroup.
    ''' The main list relies on ViewPur already set by BuildingPurview.
    ''' </summary>
    Private Function BuildingSQLView(ByVal RID As String, ByVal TID As String, ByVal ID As String) As Boolean
        'R:报表（体）ID
        'TID：主张（体）ID
        'ID：主张ID

        Dim SV As SCDataView = GridQY.Children(0)

        '获取选项卡的冻结列信息
        FCC = 0  '清空冻结列数
        ' PR receives the SYS_TABLE rows. TableField receives this user's SYS_FIELD_EV rows, which
        ' mark fields to drop from the select list.
        Dim PR As System.Data.Wpf.Sqlite.DataTable
        Dim TableField As System.Data.Wpf.Sqlite.DataTable = Nothing
        Dim CQL As String = ""
        Dim LQL As String = ""
        Dim SQL2 As String = ""
        Dim TempSQL As String = ""
        Dim OrderSQL As String = "" '排序变量
        Try
            KBModule.ClearCmdB()
            ' The main list reads table-type-1 definitions and resets LockSQL. A detail reads the
            ' given TID with hidden fields excluded. The three semicolon-separated statements run
            ' as one reader call and come back as three tables in this order.
            If TID = "" Then
                LockSQL = ""
                KBModule.SQL = "SELECT * FROM SYS_TABLE WHERE TABLETYPE = 1 AND RID='" & RID & "' ORDER BY SEQ;"
                KBModule.SQL &= "SELECT * FROM SYS_VIEW_TABLEFIELD WHERE TABLETYPE = 1  AND RID='" & RID & "' ORDER BY SEQ;"
            Else
                KBModule.SQL = "SELECT * FROM SYS_TABLE WHERE RID='" & RID & "' AND TID='" & TID & "' ORDER BY SEQ;"
                KBModule.SQL &= "SELECT * FROM SYS_VIEW_TABLEFIELD WHERE TID='" & TID & "' AND ISHIDE = '0'  AND RID='" & RID & "' ORDER BY SEQ;"
            End If
            '增加查询Where、OrderBy字段
            KBModule.SQL &= "SELECT FID,FIELDNAME FROM SYS_FIELD_EV WHERE RID='" & RID & "' AND TYPE='VIEW' AND UUID='" & KBModule.UUID & "'"
            KBModule.CmdB.CommandText = KBModule.SQL
            KBModule.CmdB.CommandType = DbCommandType.Text
            KBModule.CmdB.ExecuteType = DbExecuteType.Reader
            Dim ISSum As Boolean
            Dim CER As DbCommandExecuteResult
            CER = KBModule.CmdB.Execute()
            If CER.ErrMsg = "" Then
                ' Result 0 holds the table rows, result 2 the user field rows. Result 1 is renamed
                ' and stored in the shared Ds, replacing any earlier copy, so the field loop and
                ' DataGroup read it from there.
                PR = CER.ReaderDataSet(0)
                TableField = CER.ReaderDataSet(2)
                CER.ReaderDataSet(1).TableName = "SYS_VIEW_TABLEFIELD"
                If Ds.Tables.IndexOf("SYS_VIEW_TABLEFIELD") <> -1 Then
                    Ds.Tables("SYS_VIEW_TABLEFIELD") = CER.ReaderDataSet(1)
                Else
                    Ds.Tables.Add(CER.ReaderDataSet(1))
                End If
                CER.ReaderDataSet = Nothing
                CER = Nothing
                GC.Collect()
                ' Without a table definition, loading stops with a warning, since the FROM clause
                ' and the ordering rules both come from PR row 0.
                If PR.Rows.Count = 0 Then
                    SV.DataView.IsLoading = False
                    ILC = True
                    C1.WPF.C1MessageBox.Show(Application.Current.Resources("C_Report065"), KBModule.MsgT2, C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Warning) '没有对应的字段定义，无法获取相关信息
                    Return False
                End If

                '是否是合计行报表
                ISSum = PR.Rows(0).Item("ISSUM")

                ' Only the main list uses SPTag.Tag. Its condition is expanded by GetVar and
                ' ReplaceFieldName and wrapped as " AND (...)" so it can follow ViewPur.
                If TID = "" Then
                    MainTable = PR.Rows(0).Item("TABLENAME").ToString
                    If SV.SPTag.Tag <> "" Then
                        CQL = KBModule.GetVar(SV.SPTag.Tag, "", "", "")
                        CQL = ReplaceFieldName(CQL)
                        CQL = " AND (" & CQL & ")"
                    End If
                End If

                ' CUSTOMWHERE is expanded the same way into LQL, which applies to both the main
                ' list and details.
                If PR.Rows(0).Item("CUSTOMWHERE") <> "" Then
                    Dim STR1 As String = PR.Rows(0).Item("CUSTOMWHERE").ToString
                    STR1 = KBModule.GetVar(STR1, "", "", "")
                    STR1 = ReplaceFieldName(STR1)
                    LQL = " AND (" & STR1 & ")"
                End If

                ' B_Search.Tag holds a filter table whose rows pair a table name (TN) with a
                ' condition (TJ). The main list reads the MAINTABLE row's TJ as an ID list. A
                ' detail trims the trailing connector: "OR " loses three characters, any other
                ' ending loses five, the length of " AND ".
                If SV.B_Search.Tag IsNot Nothing Then
                    Dim FilterDt As System.Data.Wpf.Sqlite.DataTable = SV.B_Search.Tag
                    If TID = "" Then
                        Dim query = From Row In FilterDt.Rows Where Row.Item("TN") = "MAINTABLE"
                        If query.Count > 0 Then
                            Dim TempTJ As String = query(0).Item("TJ")
                            TempSQL = " AND (ID IN (" & TempTJ & "))"
                        End If
                    Else
                        Dim query = From Row In FilterDt.Rows Where Row.Item("TN") = PR.Rows(0).Item("TABLENAME")
                        If query.Count > 0 Then
                            Dim TempTJ As String = query(0).Item("TJ")
                            If Right(TempTJ, 3) = "OR " Then
                                TempTJ = Left(TempTJ, TempTJ.Length - 3)
                            Else
                                TempTJ = Left(TempTJ, TempTJ.Length - 5)
                            End If
                            TempSQL = "AND (" & TempTJ & ")"
                        End If
                    End If
                End If
                ' On the main list, a search filter replaces the SPTag condition rather than being
                ' combined with it.
                If TempSQL <> "" And TID = "" Then  '不为空
                    CQL = ""
                End If

                ' CUSTOMORDERBY wins when set. Otherwise the main list shows the newest CDATE
                ' first and a detail follows SEQ.
                If PR.Rows(0).Item("CUSTOMORDERBY") <> "" Then
                    OrderSQL = " ORDER BY " & PR.Rows(0).Item("CUSTOMORDERBY").ToString
                    OrderSQL = ReplaceFieldName(OrderSQL)
                ElseIf TID = "" Then
                    OrderSQL = " ORDER BY CDATE DESC"
                Else
                    OrderSQL = " ORDER BY SEQ"
                End If
                ' FCC, cleared to 0 at the top, takes the tab's frozen column count.
                If PR.Rows(0).Item("FROZENCOLUMN") IsNot Nothing Then
                    FCC = PR.Rows(0).Item("FROZENCOLUMN")
                End If
            Else
                SV.DataView.IsLoading = False
                ILC = True
                C1.WPF.C1MessageBox.Show(CER.ErrMsg, KBModule.MsgT3 & "E3027", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error) '获取表字段信息失败
                Return False
            End If
            ' The select list is built up in SQL. Each column ends with a comma, and the fixed ID
            ' columns appended later close the list.
            KBModule.SQL = "Select "
            If TID = "" Then
                ' Only the grid being rebuilt is cleared. The main list and the detail grid are
                ' refreshed independently.
                SV.DataView.Columns.Clear()
                SV.DataView.ItemsSource = Nothing
            Else
                SV.DataDetails.Columns.Clear()
                SV.DataDetails.ItemsSource = Nothing
            End If
            ' Each visible field adds "expression As alias," unless it is an attachment type or
            ' appears in TableField. Plain fields use their column name. Formula fields map
            ' "转换拼音码(" to dbo.GetPYM(, then replace field names and expand variables.
            For i = 1 To Ds.Tables("SYS_VIEW_TABLEFIELD").Rows.Count
                If Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("ISHIDE") = False Then
                    Dim JudStr As String = Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("FID").ToString
                    Dim TFN As String = Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("FIELDNAME").ToString
                    Dim TFA As String = Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("FIELDALIAS").ToString
                    '如果某个字段不具备现实权限，它就不具备Where、OrderBy的权限，所以直接取消他的Where、OrderBy语句
                    Dim TT = From Row In TableField.Rows Where Row.Item("FID") = JudStr
                    If Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("DATATYPE").ToString <> "附件型" And TT.Count = 0 Then
                        If Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("FIELDFORMULA") = "" Then
                            SQL2 = ""
                            If Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("DATATYPE").ToString = "日期型" Then
                                SQL &= " " & TFN & " As " & TFA & ","
                            Else
                                SQL &= "" & TFN & " As " & TFA & ","
                            End If
                        Else
                            SQL2 = Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("FIELDFORMULA")
                            SQL2 = Replace(SQL2, "转换拼音码(", "dbo.GetPYM(")
                            SQL2 = ReplaceFieldName(SQL2)
                            SQL2 = KBModule.GetVar(SQL2, "", "", "")
                            SQL &= "" & SQL2 & " As " & TFA & ","
                        End If
                        ' A column aliased "锁" or "LOCK" sets LockMsg. It also sets LockSQL to
                        ' that column's name, or to its expanded formula when it has one.
                        If TFA = "锁" _
                            Or TFA = "LOCK" Then
                            LockMsg = Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(i - 1).Item("REQUIREDMSG")
                            If SQL2 = "" Then
                                LockSQL = TFN
                            Else
                                LockSQL = SQL2
                            End If
                        End If
                    End If
                    ' CF and CV are emptied once per visible field, whether or not that field was
                    ' added.
                    CF.Clear()
                    CV.Clear()
                End If
            Next
            '用户字段
            Dim ATR = From Row In Ds.Tables("SYS_VIEW_TEMPLATE").Rows Where Row.Item("RID") = RID
            If ATR.Count = 0 Then
                SV.DataView.IsLoading = False
                Return False
            End If
            ' Exit For makes this loop run exactly once, always using ATR(0).
            For a = 1 To ATR.Count
                If Ds.Tables("SYS_VIEW_TABLEFIELD").Rows.Count > 0 Then
                    ' The audit columns are added unless hidden, with labels from resources
                    ' C_Report061 to C_Report064. Example: with ViewPur "CDID='d1'", LQL " AND
                    ' (x)" and the default order, the query ends "From T Where CDID='d1' AND (x)
                    ' ORDER BY CDATE DESC".
                    If TID = "" Then
                        If ATR(0).Item("ISHIDEADDUSER") = False Then
                            SQL = SQL & "CUNAME AS " & Application.Current.Resources("C_Report061") & ","
                        End If
                        If ATR(0).Item("ISHIDEADDDATE") = False Then
                            SQL = SQL & KBModule.GetFieldDateTimeFormat("CDATE") & " As " & Application.Current.Resources("C_Report062") & ","
                        End If
                        If ATR(0).Item("ISHIDEALTERUSER") = False Then
                            SQL = SQL & "EUNAME AS " & Application.Current.Resources("C_Report063") & ","
                        End If
                        If ATR(0).Item("ISHIDEALTERDATE") = False Then
                            SQL = SQL & KBModule.GetFieldDateTimeFormat("EDATE") & " As " & Application.Current.Resources("C_Report064") & ","
                        End If
                        SQL = SQL & "ID,WFID,CUID,CDID  From " & Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(0).Item("TABLENAME").ToString & " Where " & ViewPur & LQL & CQL & TempSQL & OrderSQL
                        If DataListView(SQL, False, ISSum) = False Then
                            Return False
                        End If
                    Else
                        ' A detail adds only ID and filters on the master ID instead of ViewPur.
                        ' DataListView is told by True that it is filling the detail grid.
                        SQL = SQL & "ID From " & Ds.Tables("SYS_VIEW_TABLEFIELD").Rows(0).Item("TABLENAME").ToString & " Where ID='" & ID & "' " & LQL & CQL & TempSQL & OrderSQL
                        If DataListView(SQL, True, ISSum) = False Then
                            Return False
                        End If
                    End If
                    DataGroup(RID)
                Else
                    ' With no field definitions in Ds, the table name comes from PR row 0 instead.
                    ' The main-list query is still built with the audit columns.
                    If ATR(0).Item("ISHIDEADDUSER") = False Then
                        SQL = SQL & "CUNAME AS " & Application.Current.Resources("C_Report061") & ","
                    End If
                    If ATR(0).Item("ISHIDEADDDATE") = False Then
                        SQL = SQL & KBModule.GetFieldDateTimeFormat("CDATE") & " As " & Application.Current.Resources("C_Report062") & ","
                    End If
                    If ATR(0).Item("ISHIDEALTERUSER") = False Then
                        SQL = SQL & "EUNAME AS " & Application.Current.Resources("C_Report063") & ","
                    End If
                    If ATR(0).Item("ISHIDEALTERDATE") = False Then
                        SQL = SQL & KBModule.GetFieldDateTimeFormat("EDATE") & " As " & Application.Current.Resources("C_Report064") & ","
                    End If
                    SQL = SQL & "ID,WFID,CUID,CDID  From " & PR.Rows(0).Item("TABLENAME").ToString & " Where " & ViewPur & LQL & CQL & TempSQL & OrderSQL
                    If DataListView(SQL, False, ISSum) = False Then
                        Return False
                    End If
                    DataGroup(RID)
                End If
                Exit For
            Next
        Catch ex As Exception
            ' Any exception stops the loading indicator and shows error E3028.
            SV.DataView.IsLoading = False
            ILC = True
            C1.WPF.C1MessageBox.Show(ex.Message, KBModule.MsgT3 & "E3028", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error) '发生错误
            Return False
        End Try
        Return True
    End Function
End Class
