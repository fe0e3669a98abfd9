' Fills two tree views with the fields a formula can reference: TreeTable gets nodes for the
' tables listed in ListHas, and TreeLocal gets red nodes for the tables in Ds(1). Both methods
' follow the same pattern. They add one expanded parent node per table, reset and run the shared
' CmdB reader query for that table's fields, then add one child per field row. Each child's Uid is
' an "insert text|display text" pair, and its Tag marks which tree it came from, "S" or "L". Each
' real field child is then handed to FieldFunction with its DATATYPEID. LY and BB keep only the
' result of the last table queried.
Imports System.Data.Wpf.Sqlite
Imports C1.WPF

Partial Public Class DesignFormula
    Inherits System.Windows.Controls.UserControl

    '逻辑表能进行筛选的字段信息
    Public LY As System.Data.Wpf.Sqlite.DataTable

    '报表表能进行筛选的字段信息
    Public BB As System.Data.Wpf.Sqlite.DataTable

    '是否已经变更过
    Private S As Integer

    ''' <summary>
    ''' Only Ds(1) is read here, and its rows must carry TID, TABLEALIAS and TABLENAME columns for
    ''' SetLocalList.
    ''' </summary>
    Private Ds As System.Data.Wpf.Sqlite.DataTableCollection

    ''' <summary>
    ''' If any of FormulaType2, 3, 4 or 6 is checked, SetLocalList puts the table-qualified field
    ''' name in each local Uid instead of the bare bracketed field name.
    ''' </summary>
    Friend WithEvents FormulaType2 As System.Windows.Controls.RadioButton
    Friend WithEvents FormulaType3 As System.Windows.Controls.RadioButton
    Friend WithEvents FormulaType4 As System.Windows.Controls.RadioButton
    Friend WithEvents FormulaType6 As System.Windows.Controls.RadioButton
    ''' <summary>
    ''' Each item's Tag is split on "|": the first part is a table id, optionally ending in ".dbo"
    ''' or ".dbu", and the second part becomes the parent node's bracketed Uid.
    ''' </summary>
    Friend WithEvents ListHas As System.Windows.Controls.ListBox
    Friend WithEvents TreeTable As C1.WPF.C1TreeView
    Friend WithEvents TreeLocal As C1.WPF.C1TreeView

    ''' <summary>
    ''' 设置表可用列表
    ''' </summary>
    ''' <remarks></remarks>
    Private Function SetTableList() As Boolean
        Dim Arr() As String
        Dim DataBaseType As String = ""
        Try
            ' Clearing first makes each call rebuild the tree, so repeated calls do not stack
            ' duplicate nodes.
            TreeTable.Items.Clear()
            For j As Integer = 1 To ListHas.Items.Count  '保存[表的ID]|[表名]
                Arr = Split(ListHas.Items(j - 1).Tag, "|")
                Dim HX As New C1TreeViewItem
                Dim Pa As New C1TreeViewItem
                HX.Header = ListHas.Items(j - 1).Content
                HX.Uid = "[" & Arr(1) & "]"
                ' Example: Tag "1234.dbo|Sales" gives HX.Tag "1234" and Uid "[Sales]", and its
                ' columns are read from SYS.VIEWS. A ".dbu" suffix reads SYS.TABLES ordered by
                ' COLUMN_ID, and any other id is looked up whole in SYS_VIEW_TABLEFIELD.
                If Right(Arr(0), 4) = ".dbo" Then '标识是否包含.dbo
                    DataBaseType = "dbo"
                    HX.Tag = Left(Arr(0), Arr(0).Length - 4)
                ElseIf Right(Arr(0), 4) = ".dbu" Then '标识是否包含.dbu
                    DataBaseType = "dbu"
                    HX.Tag = Left(Arr(0), Arr(0).Length - 4)
                Else
                    ' DataBaseType is reset on every pass so one item's suffix never carries over
                    ' to the next item.
                    DataBaseType = ""
                    HX.Tag = Arr(0)
                End If
                HX.IsExpanded = True
                HX.HorizontalAlignment = Windows.HorizontalAlignment.Left
                TreeTable.Items.Add(HX)

                '获取该表的所有字段
                ClearCmdB()
                If DataBaseType = "dbo" Then
                    ' The CASE folds a few SYSTEM_TYPE_ID values into 0, 1 or 3 and passes the
                    ' rest through unchanged. Name and alias are the same column, and both
                    ' qualified names come out as "[view].[column]", so the first five columns
                    ' line up with the third branch.
                    CmdB.CommandText = "SELECT C.NAME AS FIELDNAME,C.NAME AS FIELDALIAS,'['+V.NAME+'].['+C.NAME+']' AS TABLEFIELDNAME,'['+V.NAME+'].['+C.NAME+']' AS TABLEFIELDALIAS,CASE WHEN SYSTEM_TYPE_ID = 167 THEN 0 WHEN SYSTEM_TYPE_ID =56 OR SYSTEM_TYPE_ID =108 THEN 1 WHEN SYSTEM_TYPE_ID =61 THEN 3 ELSE SYSTEM_TYPE_ID END AS DATATYPEID " _
                      & " FROM SYS.COLUMNS C,SYS.VIEWS V WHERE C.OBJECT_ID=" + HX.Tag + " AND C.OBJECT_ID=V.OBJECT_ID"
                ElseIf DataBaseType = "dbu" Then
                    CmdB.CommandText = "SELECT C.NAME AS FIELDNAME,C.NAME AS FIELDALIAS,'['+V.NAME+'].['+C.NAME+']' AS TABLEFIELDNAME,'['+V.NAME+'].['+C.NAME+']' AS TABLEFIELDALIAS,CASE WHEN SYSTEM_TYPE_ID = 167 THEN 0 WHEN SYSTEM_TYPE_ID =56 OR SYSTEM_TYPE_ID =108 THEN 1 WHEN SYSTEM_TYPE_ID =61 THEN 3 ELSE SYSTEM_TYPE_ID END AS DATATYPEID " _
                      & " FROM SYS.COLUMNS C,SYS.TABLES V WHERE C.OBJECT_ID=" + HX.Tag + " AND C.OBJECT_ID=V.OBJECT_ID ORDER BY COLUMN_ID"
                Else
                    ' Single quotes are doubled so the id is embedded as one SQL string literal.
                    CmdB.CommandText = "SELECT FIELDNAME,FIELDALIAS,TABLEFIELDNAME,TABLEFIELDALIAS,DATATYPEID,TABLENAME,TABLEALIAS,TABLETYPE FROM SYS_VIEW_TABLEFIELD WHERE TID ='" & Replace(Arr(0), "'", "''") & "' ORDER BY SEQ"
                End If
                CmdB.ExecuteType = DbExecuteType.Reader
                CmdB.CommandType = DbCommandType.Text
                Dim D As DbCommandExecuteResult = CmdB.Execute
                ' An empty ErrMsg means success. On any error, the message is shown and the whole
                ' build stops with False, leaving the tree filled only up to this table.
                If D.ErrMsg = "" Then '提示可用字段列表
                    LY = D.ReaderResult
                    ' The result is detached from D once LY holds it, so LY is the only reference
                    ' kept.
                    D.ReaderResult = Nothing
                    For i As Integer = 1 To LY.Rows.Count
                        Dim Children As New C1TreeViewItem
                        Children.Header = LY.Rows(i - 1)("FIELDALIAS").ToString
                        ' CInt throws if DATATYPEID is null or not numeric; the outer Catch then
                        ' reports E4019 and returns False.
                        Dim DataTypeId As Integer = CInt(LY.Rows(i - 1)("DATATYPEID"))
                        Children.Uid = LY.Rows(i - 1)("TABLEFIELDNAME").ToString & "|" & LY.Rows(i - 1)("TABLEFIELDALIAS").ToString
                        Children.Tag = "S"
                        HX.Items.Add(Children)
                        ' The synthetic nodes are appended after the last real field. They are
                        ' added only for the SYS_VIEW_TABLEFIELD branch, because only that query
                        ' returns TABLENAME, TABLEALIAS and TABLETYPE. They read row 0, and a
                        ' table with no field rows gets none.
                        If i = LY.Rows.Count Then
                            If DataBaseType <> "dbo" AndAlso DataBaseType <> "dbu" Then
                                Dim Children2 As New C1TreeViewItem
                                Children2.Header = "报表ID"
                                Children2.Uid = "[" & LY.Rows(0)("TABLENAME").ToString & "].[ID]|[" & LY.Rows(0)("TABLEALIAS").ToString & "].[报表ID]"
                                Children2.Tag = "S"
                                HX.Items.Add(Children2)
                                ' When TABLETYPE on the first row equals 1, four more columns are
                                ' offered: CUID, CDID, CDATE and EDATE.
                                If LY.Rows(0)("TABLETYPE") = 1 Then
                                    Children2 = New C1TreeViewItem
                                    Children2.Header = "报表填报人ID"
                                    Children2.Uid = "[" & LY.Rows(0)("TABLENAME").ToString & "].[CUID]|[" & LY.Rows(0)("TABLEALIAS").ToString & "].[报表填报人ID]"
                                    Children2.Tag = "S"
                                    HX.Items.Add(Children2)

                                    Children2 = New C1TreeViewItem
                                    Children2.Header = "报表填报部门ID"
                                    Children2.Uid = "[" & LY.Rows(0)("TABLENAME").ToString & "].[CDID]|[" & LY.Rows(0)("TABLEALIAS").ToString & "].[报表填报部门ID]"
                                    Children2.Tag = "S"
                                    HX.Items.Add(Children2)

                                    Children2 = New C1TreeViewItem
                                    Children2.Header = "报表填报时间"
                                    Children2.Uid = "[" & LY.Rows(0)("TABLENAME").ToString & "].[CDATE]|[" & LY.Rows(0)("TABLEALIAS").ToString & "].[报表填报时间]"
                                    Children2.Tag = "S"
                                    HX.Items.Add(Children2)

                                    Children2 = New C1TreeViewItem
                                    Children2.Header = "报表最后修改时间"
                                    Children2.Uid = "[" & LY.Rows(0)("TABLENAME").ToString & "].[EDATE]|[" & LY.Rows(0)("TABLEALIAS").ToString & "].[报表最后修改时间]"
                                    Children2.Tag = "S"
                                    HX.Items.Add(Children2)
                                End If
                            End If
                        End If
                        ' Only real field nodes reach FieldFunction; the synthetic nodes added
                        ' above are never passed to it.
                        Me.FieldFunction(Children, DataTypeId)
                    Next
                Else
                    C1MessageBox.Show(D.ErrMsg, MsgT3 & "E4018", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                    Return False
                End If
            Next
            ' True is returned only after every ListHas item's query has succeeded.
            Return True
        Catch ex As Exception
            C1MessageBox.Show(ex.Message, MsgT3 & "E4019", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    '设定本表的列表栏
    Private Sub SetLocalList()

        ' Alpha 255 with red 255 gives opaque red, which sets every TreeLocal node apart from the
        ' TreeTable nodes.
        Dim BS As New System.Windows.Media.SolidColorBrush
        BS.Color = System.Windows.Media.Color.FromArgb(255, 255, 0, 0)
        TreeLocal.Items.Clear()
        Dim TID As String
        For J As Integer = 1 To Ds(1).Rows.Count
            TID = Ds(1).Rows(J - 1)("TID").ToString
            Dim HX As New C1TreeViewItem
            Dim Pa As New C1TreeViewItem
            HX.Header = Ds(1).Rows(J - 1)("TABLEALIAS").ToString
            ' The parent Uid is the fixed prefix "BBB." followed by the bracketed table name.
            HX.Uid = "BBB.[" & Ds(1).Rows(J - 1)("TABLENAME").ToString & "]"
            HX.Foreground = BS
            HX.Tag = TID
            HX.IsExpanded = True
            HX.HorizontalAlignment = Windows.HorizontalAlignment.Left
            TreeLocal.Items.Add(HX)

            '获取该表的所有字段
            ClearCmdB()
            ' Unlike the "S" query, this one has no TABLETYPE column, so local tables never get
            ' the extra filler nodes.
            CmdB.CommandText = "SELECT FIELDALIAS,FIELDNAME,TABLEFIELDNAME,TABLEFIELDALIAS,DATATYPEID,TABLENAME,TABLEALIAS FROM SYS_VIEW_TABLEFIELD WHERE TID ='" & Replace(TID, "'", "''") & "' ORDER BY SEQ"
            CmdB.ExecuteType = DbExecuteType.Reader
            CmdB.CommandType = DbCommandType.Text
            Dim D As DbCommandExecuteResult = CmdB.Execute
            If D.ErrMsg = "" Then '提示列表
                BB = D.ReaderResult
                D.ReaderResult = Nothing
                GC.Collect()
                For i As Integer = 1 To BB.Rows.Count
                    Dim Children As New C1TreeViewItem
                    Children.Foreground = BS
                    Children.Header = BB.Rows(i - 1)("FIELDALIAS").ToString
                    Dim DataTypeId As Integer = CInt(BB.Rows(i - 1)("DATATYPEID"))
                    ' Example: with TABLEFIELDNAME "[T].[F]" and FIELDNAME "F", a checked type
                    ' gives "[T].[F]|…" and otherwise "[F]|…". The display half always starts with
                    ' the fixed "本报表." prefix.
                    If FormulaType2.IsChecked Or FormulaType3.IsChecked Or FormulaType4.IsChecked Or FormulaType6.IsChecked Then
                        Children.Uid = BB.Rows(i - 1)("TABLEFIELDNAME").ToString & "|本报表." & BB.Rows(i - 1)("TABLEFIELDALIAS").ToString
                    Else
                        Children.Uid = "[" & BB.Rows(i - 1)("FIELDNAME").ToString & "]|本报表." & BB.Rows(i - 1)("TABLEFIELDALIAS").ToString
                    End If
                    Children.Tag = "L"
                    HX.Items.Add(Children)
                    ' Only the single ID node is added after the last field, and it reads the
                    ' table and alias from row 0.
                    If i = BB.Rows.Count Then
                        Dim Children2 As New C1TreeViewItem
                        Children2.Header = "报表ID"
                        Children2.Uid = "[" & BB.Rows(0)("TABLENAME").ToString & "].[ID]|本报表.[" & BB.Rows(0)("TABLEALIAS").ToString & "].[报表ID]"
                        Children2.Tag = "L"
                        HX.Items.Add(Children2)
                    End If
                    ' Each real local field goes through the same FieldFunction call as the table
                    ' fields.
                    Me.FieldFunction(Children, DataTypeId)
                Next
            Else
                ' A failed query is reported, but the loop moves on to the next table instead of
                ' stopping, and no status is returned.
                C1MessageBox.Show(D.ErrMsg, MsgT3 & "E4020", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
            End If
        Next

    End Sub

End Class
