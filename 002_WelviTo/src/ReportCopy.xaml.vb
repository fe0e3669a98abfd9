Imports C1.WPF
Imports System.Data.Wpf.Sqlite
Imports System.IO.Compression
Imports Newtonsoft
Imports Newtonsoft.Json
Partial Public Class ReportCopy
    ''' <summary>
    ''' The Tag of W supplies the source record's RID to every query here, and is replaced with True
    ''' after a successful save or False on cancel just before the window closes.
    ''' </summary>
    Public W As C1Window
    ''' <summary>
    ''' Selects the copy mode. 1 copies a SYS_TEMPLATE record with its tables, fields and formulas.
    ''' 3 copies a SYS_TEMPLATE_CHART record. Any other value, such as 2, is refused in
    ''' OKButton_Click before anything is queued.
    ''' </summary>
    Public TempType As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Unhooks itself first so it runs once. It then reads the source number and name to prefill
    ''' both input boxes, and locks the table, formula and workflow options for modes 2 and 3.
    ''' </summary>
    Private Sub ReportCopy_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        RemoveHandler Me.Loaded, AddressOf ReportCopy_Loaded
        ClearCmdB()
        ' Only modes 1 and 3 set a query here; they read different source tables, but both fetch
        ' the number and name of the record whose RID is held in W's Tag.
        If TempType = 1 Then
            CmdB.CommandText = "SELECT TEMPLATENUMBER,TEMPLATENAME FROM SYS_TEMPLATE WHERE RID='" + W.Tag + "'"
        ElseIf TempType = 3 Then
            CmdB.CommandText = "SELECT TEMPLATENUMBER,TEMPLATENAME FROM SYS_TEMPLATE_CHART WHERE RID='" + W.Tag + "'"
        End If
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim result As DbCommandExecuteResult = CmdB.Execute()
        If result.ErrMsg = "" Then
            If result.ReaderResult.Rows.Count > 0 Then
                ' A source numbered R100, for example, is prefilled as R100_ followed by the
                ' C_Copy008 resource text; the user may still edit both boxes before confirming.
                T_NUMBER.Text = result.ReaderResult.Rows(0).Item("TEMPLATENUMBER") + "_" + CStr(Application.Current.Resources.Item("C_Copy008"))
                T_NAME.Text = result.ReaderResult.Rows(0).Item("TEMPLATENAME") + "_" + CStr(Application.Current.Resources.Item("C_Copy008"))
            Else
                ' With no matching source row the boxes are left as they were and only a warning
                ' is shown; the option lockdown further down still runs.
                C1MessageBox.Show(Application.Current.Resources.Item("C_Copy009"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            End If
            result.ReaderResult = Nothing
            result = Nothing
            GC.Collect()
        Else
            C1MessageBox.Show(result.ErrMsg, MsgT3 & "E3049", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        ' Table, formula and workflow copying belong to mode 1, so these options are cleared and
        ' disabled for the other modes; in mode 3 this means no SYS_WORKFLOW row is ever queued.
        If TempType = 2 Or TempType = 3 Then
            IsTF.IsChecked = False
            IsTF.IsEnabled = False
            IsFA.IsChecked = False
            IsFA.IsEnabled = False
            IsWK.IsChecked = False
            IsWK.IsEnabled = False
        End If
    End Sub
    ''' <summary>
    ''' Nothing has been written when this runs, because every insert is only queued and executed
    ''' inside OKButton_Click.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        W.Tag = False
        W.Close()
    End Sub

    ''' <summary>
    ''' Validates the inputs and checks that the new number and name are unused. For mode 1 it
    ''' gathers the source data, then queues every insert, update and table creation on CmdB and
    ''' runs them with one Execute near the end. Every earlier Exit Sub happens after reads only.
    ''' </summary>
    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        Dim ar(), sh, wf As String
        If T_NUMBER.Text = "" Then C1MessageBox.Show(Application.Current.Resources.Item("C_Copy010"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Exit Sub
        If T_NAME.Text = "" Then C1MessageBox.Show(Application.Current.Resources.Item("C_Copy011"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Exit Sub
        ' Copying formulas or workflow requires copying the tables too, since both are rewritten
        ' using the new table names and aliases that only the table copy produces.
        If IsFA.IsChecked And Not IsTF.IsChecked Then
            C1MessageBox.Show(Application.Current.Resources.Item("C_Copy012"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        ElseIf IsWK.IsChecked And Not IsTF.IsChecked Then
            C1MessageBox.Show(Application.Current.Resources.Item("C_Copy013"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Single quotes are doubled for the SQL literals below, so O'Neil becomes O''Neil; these
        ' escaped forms are reused in every later statement, including the new aliases built from
        ' tName.
        Dim tNumber As String = Replace(T_NUMBER.Text, "'", "''")
        Dim tName As String = Replace(T_NAME.Text, "'", "''")
        ClearCmdB()
        ' The check passes only when neither the number nor the name exists in SYS_VIEW_TEMPLATE;
        ' a match on either one blocks the copy.
        CmdB.CommandText = "SELECT RID FROM SYS_VIEW_TEMPLATE Where TEMPLATENUMBER='" & tNumber & "' OR TEMPLATENAME='" & tName & "'"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        Dim result As DbCommandExecuteResult = CmdB.Execute()
        If result.ErrMsg = "" Then
            If result.ReaderResult.Rows.Count > 0 Then
                C1MessageBox.Show(Application.Current.Resources.Item("C_Copy014"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                Exit Sub
            End If
            result.ReaderResult = Nothing
            result = Nothing
            GC.Collect()
        Else
            C1MessageBox.Show(result.ErrMsg, MsgT3 & "E3051", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
        ' r is the RID of the new copy; every row inserted below carries it in place of the source
        ' RID taken from W's Tag.
        Dim r As String = Guid.NewGuid.ToString()
        Dim sql As String = ""
        Dim temp1 As DataTable = Nothing
        Dim temp2 As DataTable = Nothing
        Dim Files() As Byte = Nothing
        If TempType = 1 Then
            ClearCmdB()
            ' The source template's stored file bytes are kept in Files, both as a precondition
            ' and so the workbook can be reopened later when tables are copied.
            CmdB.CommandText = "SELECT FILES FROM SYS_TEMPLATE WHERE RID='" + W.Tag + "'"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim fileResult As DbCommandExecuteResult = CmdB.Execute()
            If fileResult.ErrMsg = "" Then
                If fileResult.ReaderResult.Rows.Count > 0 Then
                    Files = fileResult.ReaderResult.Rows(0).Item(0)
                Else
                    C1MessageBox.Show(Application.Current.Resources.Item("C_Copy015"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Else
                C1MessageBox.Show(fileResult.ErrMsg, MsgT3 & "E3053", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            End If

            ClearCmdB()
            ' Rows come back ordered by TABLETYPE and then SEQ, with empty NEWNAME and NEWALIAS
            ' columns. The loop below fills those columns, turning temp1 into the mapping from
            ' each old table to its new name and alias.
            CmdB.CommandText = "SELECT TID,TABLENAME,TABLEALIAS,TABLETYPE,'' AS NEWNAME,'' AS NEWALIAS FROM SYS_TABLE WHERE RID='" + W.Tag + "' ORDER BY TABLETYPE,SEQ"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim tableResult As DbCommandExecuteResult = CmdB.Execute()
            If tableResult.ErrMsg = "" Then
                temp1 = tableResult.ReaderResult
                If temp1.Rows.Count = 0 Then
                    C1MessageBox.Show(Application.Current.Resources.Item("C_Copy016"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Else
                C1MessageBox.Show(tableResult.ErrMsg, MsgT3 & "E3053", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            End If
            ClearCmdB()
            CmdB.CommandText = "SELECT FID FROM SYS_FORMULA WHERE RID='" + W.Tag + "'"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.Reader
            Dim formulaResult As DbCommandExecuteResult = CmdB.Execute()
            If formulaResult.ErrMsg = "" Then
                ' An empty formula list is accepted; it only makes the formula loop further down
                ' run zero times.
                temp2 = formulaResult.ReaderResult
            Else
                C1MessageBox.Show(formulaResult.ErrMsg, MsgT3 & "E3053", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
                Exit Sub
            End If
            ' GetTFID is asked for as many identifiers as there are table rows and returns them
            ' comma separated; an empty first element is treated as failure and stops the copy.
            ar = Split(GetTFID(1, temp1.Rows.Count), ",")
            If ar(0) = "" Then C1MessageBox.Show(Application.Current.Resources.Item("C_Copy017"), MsgT3, C1MessageBoxButton.OK, C1MessageBoxIcon.Error) : Exit Sub
            If ar.Length > 0 Then
                ' The i-th identifier becomes the i-th row's NEWNAME. A type 1 row gets tName_
                ' plus the C_Copy021 text as its alias. Other rows get tName_, the C_Copy022 text
                ' and their position, so the third row's alias ends in 3.
                For i = 1 To ar.Length
                    temp1.Rows(i - 1).Item("NEWNAME") = ar(i - 1)
                    If temp1.Rows(i - 1).Item("TABLETYPE") = 1 Then
                        temp1.Rows(i - 1).Item("NEWALIAS") = tName & "_" & CStr(Application.Current.Resources.Item("C_Copy021"))
                    Else
                        temp1.Rows(i - 1).Item("NEWALIAS") = tName & "_" & CStr(Application.Current.Resources.Item("C_Copy022")) & i.ToString()
                    End If
                Next
            End If
        End If

        ClearCmdB()
        ' From here CmdB works as a transaction: each TransactionItem is only appended to
        ' CmdB.Transaction, and none of them runs until the Execute call near the end of this
        ' method.
        CmdB.CommandText = "A"
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Transaction
        If TempType = 1 Or TempType = 3 Then
            ' With workflow copying, sh and wf name the source columns ISFLOW and WORKFLOW so
            ' their values are copied. Otherwise the literals '0' and an empty string are written
            ' in those positions. Only the SYS_TEMPLATE insert reads them.
            If IsWK.IsChecked = True Then
                sh = "ISFLOW" : wf = "WORKFLOW"
                Dim ClassData As New TransactionItem()
                ClassData.CommandType = DbCommandType.Text
                ' Only the source's SYS_WORKFLOW row with the largest ID is duplicated, under a
                ' fresh key and the new RID.
                ClassData.CommandText = "INSERT INTO SYS_WORKFLOW SELECT '" + Guid.NewGuid.ToString() + "','" + r + "',MD5,FW FROM SYS_WORKFLOW WHERE ID=(SELECT MAX(ID) FROM SYS_WORKFLOW WHERE RID='" + W.Tag + "')"
                CmdB.Transaction.Add(ClassData)
            Else
                wf = "''" : sh = "'0'"
            End If
            If TempType = 1 Then
                ' The source row is copied column by column with only RID, number and name
                ' replaced, plus the ISFLOW and WORKFLOW positions filled from sh and wf.
                sql = "INSERT INTO SYS_TEMPLATE " +
                    "SELECT '" + r + "','" + tNumber + "','" + tName + "',GID,ISENABLE,FILES,ISQUERY,ISGRIDLINE,ISHEADING,ISSHEET,ISHSCROLLBAR,ISVSCROLLBAR,ISZERO,ISPROTECT,ISSUPER,ISHIDESAVE,ISHIDEPRINT,ISHIDEOUT,ISHIDEPIC,ISHIDEIR,ISHIDEIRS,ISHIDEDR,ISHIDESUBMIT,ISHIDEBACK,ISHIDETOOL,ISFC,WINDOWW,WINDOWH,ISHIDEFIND,ISHIDEUPLOAD,ISMAXWINDOW," + sh + ",FLOWREMARK," + wf + ",ICO,ADDNAME,SELCOLOR,ISERRMSG,BACKIMG,BACKOPA,BACKFILL,ISPOP,UUID,DLLFILE,CLASSNAME,FRL,ISHIDECAMERA,ISCLOSEMSG,CLOSETIPS,ISHIDEADDUSER,ISHIDEADDDATE,ISHIDEALTERUSER,ISHIDEALTERDATE,TITLECOLOR,DOUBLECLICK,ISLEFTTAB,ISAPP,ISHIDESAVENEW,ISSAVEMSG,APPFILE,TIPS,OUTPUTSET,ISOOBEP,ISHIDEPROG,ISAPPSUPER,BATCHID,ISHIDEPREVIEW,FORMLAYOUT,ISPRINTVERIFY,ISWINDOWMAX,ISCLOSESAVE,ISENTERTAB,ISPOSITIONRECOVERY,ISHYNOTMSG " +
                    "FROM SYS_TEMPLATE WHERE RID='" + W.Tag + "'"
                Dim ClassData As New TransactionItem()
                ClassData.CommandType = DbCommandType.Text
                ClassData.CommandText = sql
                CmdB.Transaction.Add(ClassData)
                ' For each table, references of the form [old alias]. in the copied WORKFLOW and
                ' FW texts are rewritten to [new alias].; each update is queued after the insert
                ' it targets. NEWALIAS comes from the already escaped tName, so it is not escaped
                ' again.
                If wf <> "" Then
                    For i = 1 To temp1.Rows.Count
                        ClassData = New TransactionItem()
                        ClassData.CommandType = DbCommandType.Text
                        ClassData.CommandText = "UPDATE SYS_TEMPLATE SET WORKFLOW=Replace(WORKFLOW,'[" + SqlLiteralText(temp1.Rows(i - 1).Item("TABLEALIAS")) + "].','[" + temp1.Rows(i - 1).Item("NEWALIAS") + "].') WHERE RID='" + r + "'"
                        CmdB.Transaction.Add(ClassData)
                        ClassData = New TransactionItem()
                        ClassData.CommandType = DbCommandType.Text
                        ClassData.CommandText = "UPDATE SYS_WORKFLOW SET FW=Replace(FW,'[" + SqlLiteralText(temp1.Rows(i - 1).Item("TABLEALIAS")) + "].','[" + temp1.Rows(i - 1).Item("NEWALIAS") + "].') WHERE RID='" + r + "'"
                        CmdB.Transaction.Add(ClassData)
                    Next
                End If
                ClassData = New TransactionItem()
                ClassData.CommandType = DbCommandType.Text
                ' Extension rows are copied with new keys from the database's NEWID() and with the
                ' new RID.
                ClassData.CommandText = "INSERT INTO SYS_REPORT_EXTEND " +
                "SELECT NEWID(),SEQ,'" + r + "',NAME,ISENABLE,TYPE,VERIFYMSG1,VERIFYMSG2,COMPLETEMSG,VERIFYSQL,EXECSQL " +
                "FROM SYS_REPORT_EXTEND WHERE RID='" + W.Tag + "'"
                CmdB.Transaction.Add(ClassData)
            ElseIf TempType = 3 Then
                ' Mode 3 copies only the chart record itself; no tables, fields, formulas or
                ' extension rows are copied.
                sql = "INSERT INTO SYS_TEMPLATE_CHART " &
                "SELECT '" & r & "','" & tNumber & "','" & tName & "',GID,ICO,TITLECOLOR,ISSUPER,ISENABLE,ISSINGLE,ISGRID,ISPOS,ISANGLE," &
                "ISVALUE,ISCDS,TYPEID,PALETTEID,EXECSQL,CIN,CDV,CDS,UUID,ISDATA,ISAPP,REMARK,ISTIP,ISPERCENT,LABELOFFSET,ISVIEWVALUE,TIPS,CTS,ISAS  FROM SYS_TEMPLATE_CHART WHERE RID='" + W.Tag + "'"
                Dim ClassData As New TransactionItem()
                ClassData.CommandType = DbCommandType.Text
                ClassData.CommandText = sql
                CmdB.Transaction.Add(ClassData)
            End If
        Else
            C1MessageBox.Show(Application.Current.Resources.Item("C_Copy018"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Without IsPW, only the permission rows for the current UUID and one fixed UUID are
        ' carried over. With it, every permission row of the source is copied to the new RID.
        If Not IsPW.IsChecked Then
            sql = "INSERT INTO SYS_PURVIEW SELECT UUID,'" & r & "',REPORTADD,REPORTVIEW,REPORTEDIT,REPORTDEL,REPORTOUT,REPORTPRINT,BATCHEXPORT,BULKIMPORT," &
                "CUSTOMVIEW,REPORTISLOCK,REPORTUNLOCK,TYPE FROM SYS_PURVIEW WHERE RID='" + W.Tag + "' AND (UUID='" + UUID + "' OR UUID='0e6c2110-37a6-40e0-8fd9-a82edad11bae')"
        Else
            sql = "INSERT INTO SYS_PURVIEW SELECT UUID,'" & r & "',REPORTADD,REPORTVIEW,REPORTEDIT,REPORTDEL,REPORTOUT,REPORTPRINT,BATCHEXPORT,BULKIMPORT," &
                "CUSTOMVIEW,REPORTISLOCK,REPORTUNLOCK,TYPE FROM SYS_PURVIEW WHERE RID='" + W.Tag + "'"
        End If
        Dim classdata0 As New TransactionItem()
        classdata0.CommandType = DbCommandType.Text
        classdata0.CommandText = sql
        CmdB.Transaction.Add(classdata0)

        If TempType = 1 Then
            ' When tables are not copied, a fresh main table is registered under the first GetTFID
            ' name with alias tName_主表 and default settings. It is then created from the
            ' MainTableColumns column list.
            If Not IsTF.IsChecked Then
                Dim ClassData As New TransactionItem()
                ClassData.CommandText = "INSERT INTO SYS_TABLE(RID,TID,TABLENAME,TABLEALIAS,TABLESHEET,AREAADDRESS,TABLETYPE,SEQ,MERGEAREA,CUSTOMWHERE,FROZENCOLUMN,ISNOTSAVE,ISHIDE,CUSTOMORDERBY,CUSTOMTAG,ISCONST,KEYTIPS,NOTRC,ISSUM,APPFROZENCOLUMN,OLDTID,OLDTNN,OLDTNA) " &
                                        " VALUES('" & r & "','" & Guid.NewGuid.ToString() & "','" & ar(0) & "','" & tName & "_主表','','',1,1,'','',0,'0','0','','','0','','0','0',0,'','','')"
                ClassData.CommandType = DbCommandType.Text : CmdB.Transaction.Add(ClassData)
                ClassData = New TransactionItem()
                ClassData.CommandText = "CREATE TABLE " & ar(0) & " (" & MainTableColumns & ")"
                ClassData.CommandType = DbCommandType.Text : CmdB.Transaction.Add(ClassData)
            Else

                ' When tables are copied, the source workbook is opened from Files so that defined
                ' names can follow renamed detail tables; each workbook access is wrapped in
                ' GetLock and ReleaseLock.
                Dim wb As New SpreadsheetGear.Windows.Controls.WorkbookView()
                ' A missing file stops the copy here, before the workbook is opened and before
                ' anything is executed.
                If Files Is Nothing Then C1MessageBox.Show(Application.Current.Resources.Item("C_Copy019"), MsgT2, C1MessageBoxButton.OK, C1MessageBoxIcon.Warning) : Exit Sub
                wb.GetLock()
                Dim ss As SpreadsheetGear.IWorkbook = wb.ActiveWorkbookSet.Workbooks.OpenFromMemory(Files)
                Dim rg As SpreadsheetGear.IRange = ss.ActiveWorksheet.Range
                wb.ReleaseLock()
                Dim ClassData As TransactionItem
                ' For each source table this queues a SYS_TABLE row under a new TID with NEWNAME
                ' and NEWALIAS, and copies of its SYS_FIELD rows pointing at that TID. It also
                ' queues an empty table with the same columns, since WHERE 1=2 selects no rows.
                For i = 1 To temp1.Rows.Count
                    Dim id As String = Guid.NewGuid.ToString()
                    ClassData = New TransactionItem()
                    ClassData.CommandText = "INSERT INTO SYS_TABLE(RID,TID,TABLENAME,TABLEALIAS,TABLESHEET,AREAADDRESS,TABLETYPE,SEQ,MERGEAREA,CUSTOMWHERE,FROZENCOLUMN,ISNOTSAVE,ISHIDE,CUSTOMORDERBY,CUSTOMTAG,ISCONST,KEYTIPS,NOTRC,ISSUM,APPFROZENCOLUMN,OLDTID,OLDTNN,OLDTNA) " &
                                            " SELECT '" + r + "','" + id + "','" + temp1.Rows(i - 1).Item("NEWNAME") + "','" + temp1.Rows(i - 1).Item("NEWALIAS") +
                                            "',TABLESHEET,AREAADDRESS,TABLETYPE,SEQ,MERGEAREA,CUSTOMWHERE,FROZENCOLUMN,ISNOTSAVE,ISHIDE,CUSTOMORDERBY,CUSTOMTAG,ISCONST,KEYTIPS,NOTRC,ISSUM,APPFROZENCOLUMN,OLDTID,OLDTNN,OLDTNA FROM SYS_TABLE WHERE TID='" + temp1.Rows(i - 1).Item("TID") + "'"
                    ClassData.CommandType = DbCommandType.Text : CmdB.Transaction.Add(ClassData)
                    ClassData = New TransactionItem()
                    ClassData.CommandText = "INSERT INTO SYS_FIELD SELECT NewID(),'" + id + "',FIELDNAME,FIELDALIAS,FIELDSHEET,FIELDADDRESS,FIELDLENGTH,FIELDDECIMAL,DATATYPE,ISKEY,ISREQUIRED,ISEDIT,ISHIDE,REQUIREDMSG,SEQ,HYPERLINK,ISVIEWDATE,ISVIEWTIME,FIELDFORMULA,ISDATE,ISTIME,ISNOTDATA,ISTHE,IMAGEW,IMAGEH,ISFC,FIELDFORMAT,ISBOOL,ISAPP,ISNOTCLEAR,DIMID,FIELDXY,ISCLIP,FPSIZE,FPSUFFIX,ISHIDEAPP FROM SYS_FIELD WHERE TID='" + temp1.Rows(i - 1).Item("TID") + "'"
                    ClassData.CommandType = DbCommandType.Text : CmdB.Transaction.Add(ClassData)
                    ClassData = New TransactionItem()
                    ClassData.CommandText = "SELECT *  INTO " + temp1.Rows(i - 1).Item("NEWNAME") + " FROM " + temp1.Rows(i - 1).Item("TABLENAME") + " WHERE 1=2"
                    ClassData.CommandType = DbCommandType.Text : CmdB.Transaction.Add(ClassData)
                    ' For detail tables (TABLETYPE 2), a workbook name equal to the old table name
                    ' is replaced by one named after the new table, keeping the same RefersTo;
                    ' absent names are left alone.
                    If temp1.Rows(i - 1).Item("TABLETYPE") = 2 Then
                        wb.GetLock()
                        Dim newxxx As String = temp1.Rows(i - 1).Item("TABLENAME").ToString()
                        Dim newxxx1 As String = temp1.Rows(i - 1).Item("NEWNAME").ToString()
                        If ss.Names(newxxx) IsNot Nothing Then
                            Dim old As String = ss.Names(newxxx).RefersTo
                            ss.Names(newxxx).Delete()
                            ss.Names.Add(newxxx1, old)
                        End If
                        wb.ReleaseLock()
                    End If
                Next
                ' With more than one table row, the renamed workbook is saved in Excel 8 format
                ' and written over the FILES value copied into the new template row, passed as a
                ' parameter; otherwise the copied file is kept unchanged.
                If temp1.Rows.Count > 1 Then
                    wb.GetLock()
                    Files = ss.SaveToMemory(SpreadsheetGear.FileFormat.Excel8)
                    wb.ReleaseLock()
                    ClassData = New TransactionItem()
                    ClassData.CommandText = "UPDATE SYS_TEMPLATE SET FILES=@FILES WHERE RID='" & r & "'"
                    ClassData.CommandType = DbCommandType.Text
                    ClassData.Parameters.AddWithValue("@FILES", Files)
                    CmdB.Transaction.Add(ClassData)
                End If
                ss = Nothing : wb = Nothing
                ClassData = New TransactionItem()
                ' Queued after the new SYS_TABLE and SYS_FIELD inserts because its subquery finds
                ' each field's new FID by FIELDNAME through SYS_VIEW_TABLEFIELD filtered on the
                ' new RID.
                ClassData.CommandText = "INSERT INTO SYS_FIELD_EV SELECT '" + r + "',UUID,TYPE,(SELECT Distinct FID FROM SYS_VIEW_TABLEFIELD A WHERE A.FIELDNAME = SYS_FIELD_EV.FIELDNAME AND RID='" + r + "') AS FID,FIELDNAME FROM SYS_FIELD_EV WHERE RID='" + W.Tag + "'"
                ClassData.CommandType = DbCommandType.Text
                CmdB.Transaction.Add(ClassData)
            End If
        End If
        If TempType = 1 Then
            ' Each source formula gets a new FID. The Replace calls are nested as SQL text, so
            ' with tables A→X and B→Y, FORMULACONTENT becomes
            ' Replace(Replace(FORMULACONTENT,'[A]','[X]'),'[B]','[Y]').
            If IsFA.IsChecked Then
                For i = 1 To temp2.Rows.Count
                    Dim fid As String = Guid.NewGuid.ToString()
                    Dim col As String = "FORMULACONTENT" : Dim where As String = "FORMULAWHERE"
                    Dim two As String = "FILLTABLE" : Dim nickname As String = "SOURCEALIAS" : Dim where1 As String = "WHERESITE"
                    For c = 1 To temp1.Rows.Count
                        col = "Replace(" + col + ",'[" + SqlLiteralText(temp1.Rows(c - 1).Item("TABLENAME")) + "]','[" + SqlLiteralText(temp1.Rows(c - 1).Item("NEWNAME")) + "]')"
                        where = "Replace(" + where + ",'[" + SqlLiteralText(temp1.Rows(c - 1).Item("TABLENAME")) + "]','[" + SqlLiteralText(temp1.Rows(c - 1).Item("NEWNAME")) + "]')"
                        ' FILLTABLE is matched on bare table names without brackets, while
                        ' SOURCEALIAS and WHERESITE are matched on bracketed aliases rather than
                        ' table names.
                        two = "Replace(" + two + ",'" + SqlLiteralText(temp1.Rows(c - 1).Item("TABLENAME")) + "','" + SqlLiteralText(temp1.Rows(c - 1).Item("NEWNAME")) + "')"
                        nickname = "Replace(" + nickname + ",'[" + SqlLiteralText(temp1.Rows(c - 1).Item("TABLEALIAS")) + "]','[" + temp1.Rows(c - 1).Item("NEWALIAS") + "]')"
                        where1 = "Replace(" + where1 + ",'[" + SqlLiteralText(temp1.Rows(c - 1).Item("TABLEALIAS")) + "]','[" + temp1.Rows(c - 1).Item("NEWALIAS") + "]')"
                    Next
                    Dim ClassData As New TransactionItem()
                    ClassData.CommandText = "INSERT INTO SYS_FORMULA SELECT '" & fid & "','" & r & "',SEQ,FORMULANAME,ISENABLE,FORMULATYPE," & col & "," & where & "," & two & ",EXECADD,EXECEDIT,EXECVIEW," &
                    "EXECCHANGE,EXECMANAGE,EXECSAVE,EXECDEL,DELETEROW,BUTTON,ISCLEARALL,ISCLEARFILL,ISSHARE,EXECSAVETYPE,ISDISTINCT," & where1 & ",ISFILLDETAIL,ISSQL,FORMULAREMARK,ISFLOW,FLOWNODES," &
                    "COLUMNSORT,ISPROCEDURE,ISTOP,ISGROUP,ISCOLSUM,ISROWSUM,ISMS,LISTWC,EXECSUBMIT,ISTEMPTABLE,ISCLEARMATCH,ISSINGLE,ISPREVIEW,ISUL,VC,VM,VN,EXECBACK" &
                    " FROM SYS_FORMULA WHERE RID='" + W.Tag + "' AND FID='" + temp2.Rows(i - 1).Item("FID") + "'"
                    ClassData.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(ClassData)
                    ClassData = New TransactionItem()
                    ' The formula's child rows (tables, fill settings, list and list tree) are
                    ' copied under the new FID; only the fill rows also get their SOURCEALIAS
                    ' values rewritten.
                    ClassData.CommandText = "INSERT INTO SYS_FORMULA_TABLE SELECT '" + fid + "',TABLEALIAS,TABLENAME FROM SYS_FORMULA_TABLE WHERE FID='" + temp2.Rows(i - 1).Item("FID") + "'"
                    ClassData.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(ClassData)
                    ClassData = New TransactionItem()
                    ClassData.CommandText = "INSERT INTO SYS_FORMULA_FILL SELECT '" + r + "','" + fid + "'," + nickname + ",FILLTYPE,FILLFIELD,FILLALIAS,ISLOCK,ORDERBY FROM SYS_FORMULA_FILL WHERE RID='" + W.Tag + "' AND FID='" + temp2.Rows(i - 1).Item("FID") + "'"
                    ClassData.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(ClassData)
                    ClassData = New TransactionItem()
                    ClassData.CommandText = "INSERT INTO SYS_FORMULA_LIST SELECT '" + r + "','" + fid + "',SOURCE,SOURCEALIAS,ORDERBY,FILLFIELD,CHAGEFIELD,HIDEFIELD,DEFAULTRETURN,ISBOOL,ISIMAGE,FIELDFORMAT FROM SYS_FORMULA_LIST WHERE FID='" + temp2.Rows(i - 1).Item("FID") + "'"
                    ClassData.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(ClassData)
                    ClassData = New TransactionItem()
                    ClassData.CommandText = "INSERT INTO SYS_FORMULA_LIST_TREE SELECT '" + fid + "',SOFIELD,SAFIELD,OBFIELD,AD,SEQ FROM SYS_FORMULA_LIST_TREE WHERE FID='" + temp2.Rows(i - 1).Item("FID") + "'"
                    ClassData.CommandType = DbCommandType.Text
                    CmdB.Transaction.Add(ClassData)
                Next
            End If
        End If
        ' Runs every queued item. On success the user is told, W's Tag becomes True and the window
        ' closes; otherwise the error is shown with code E3052 and the dialog stays open.
        Dim saveResult As DbCommandExecuteResult = CmdB.Execute()
        If saveResult.ErrMsg = "" Then
            C1MessageBox.Show(Application.Current.Resources.Item("C_Copy020"), MsgT1, C1MessageBoxButton.OK, C1MessageBoxIcon.Information)
            W.Tag = True
            W.Close()
            Exit Sub
        Else
            C1MessageBox.Show(saveResult.ErrMsg, MsgT3 & "E3052", C1MessageBoxButton.OK, C1MessageBoxIcon.Error)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL literal, so a'b gives a''b;
    ''' Convert.ToString turns Nothing or DBNull into an empty string.
    ''' </summary>
    Private Shared Function SqlLiteralText(value As Object) As String
        Return Replace(Convert.ToString(value), "'", "''")
    End Function

End Class
