Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Advanced.Cells
Imports System.Data.Wpf.Sqlite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Newtonsoft.Json

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ReportView
    Inherits UserControl

    ''| Form value |''
    Public RID As String
    Public TYPE As String
    Public JM As String
    Public PL As String
    ''| Form value |''
    ''| Main window |''
    Public TFV As String
    Public MGID As String
    ''| Flow value |''
    ''| Main window |''
    ''| Window information |''
    Public SCE As SCExcel
    ''| Test mode |''
    Public Test As Boolean
    ''| Uneditable mode |''
    Public UR As Boolean
    ''| Window size |''
    Public WindowH, WindowW As Integer
    Public IsViewDate, IsErrMsg As Boolean
    Public IsSub As Boolean
    Public LockID As String
    ''| Navigation, application page, report |''
    Private NG As System.Windows.Navigation.NavigationService
    ''| Workbook, scope, cell |''
    ''| Image (just records) |''
    Private Shape As SpreadsheetGear.Shapes.IShape
    ''| Excel data validation |''
    Private FD As SpreadsheetGear.IRange
    ''| Value changes, events to trigger, normal edit mode yes and no |''
    Private Change, Events, YN As Boolean
    ''| PrintArea print row index |''
    Private PY As Integer
    ''| Protect whether cells |''
    ''| Whether the content of the worksheet interchange |''
    Private IsFC As Boolean
    ''| Excel is activated or not |''
    Private IsEP As Boolean
    Private ExecWC As Boolean
    ''| Data set |''
    Private Ds As DataSet = New DataSet
    ''| File id, picture |''
    Private FileList, ImgList, ExecList As New Collection
    ''| Visibility, row id settings, single rules set |''
    Private RowList, MaList, MbList As New Collection
    ''| File type, temporary template id, file (template) name |''
    Private FileType, DTFI As Integer, FileName, WFE As String
    ''| Table id, relationship table id, single unit values, details line number, because the values of the table changes |''
    Private WhereList As Collection
    Private AIDList As New Collection
    Private AgainList As New Collection
    ''| Multi-changes | Multi-choice values | Multi-choice types | Multi-choice id | Multi-selection of row type? ValueMember | Multi-choice line number Operation Number |''
    Private MultCombo, MultComboValue, MultComboType, MultComboID, MultComboSL, MultComboMM As Collection
    ''| Slicer type Slicer value Temporary account number |''
    Private JZSBBZ, JZSBJG As Integer
    Private TNA As String
    ''| Duplicate tags, quick edit flow status, workflow, binge update status |''
    Private DYH, QL As Boolean
    ''| Window size |''
    Private Position As System.Windows.Point
    ''| File name |''
    Private RName As String
    ''| Output settings, project, slicer position Multiple Flash region |''
    Private OUTPUTSET, SheetName, SelAddress As String
    ''| Dynamic flow, whether to carry out flow actions, actions preceding |''
    Private IsWF, IsHandle, IsBack As Boolean
    ''| Whether to close the confirmation message |''
    Private IsCloseMsg As Boolean
    ''| Operation sheet worksheet save the confirmation message |''
    Private IsSaveMsg As Boolean
    ''| Saved to operate the worksheet when closing returned a second save |''
    Private IsCloseSave As Boolean
    ''| Determines whether to record the flow activities |''
    Private IsNext As Boolean
    ''| If the print preview |''
    Private IsNTS As Boolean
    Private ISPrintVerify As Boolean
    Private IsEnterTab As Boolean
    ''| Resume settings scroll bar |''
    Private IsPositionRecovery As Boolean
    ''| No need to prompt for information update |''
    Private IsHYNotMsg As Boolean
    ''| Prompt |''
    Private MsgTip As String
    ''| Flow chart |''
    Private WFID As String
    Private WNID As String
    Private TDID As String
    Private WFEF As String
    Private NextNodes As IEnumerable(Of String)
    Private FlowLinks As IEnumerable(Of String)
    ''| Operation sheet worksheet timer |'' (started with the record lock, by InsertData or LoadPage)
    Private LockTimer As System.Windows.Threading.DispatcherTimer

    ''| List |''
    Private ListYN As Boolean
    Private listID As String
    Private listChild As ReportList

    ''| Form loaded completed event |''
    Private MLBU As Integer

    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents OldRoot As System.Windows.Controls.Grid
    Friend WithEvents TopRow As System.Windows.Controls.RowDefinition
    Friend WithEvents KBGRCode As C1.WPF.BarCode.C1BarCode
    Friend WithEvents BtTrigger As System.Windows.Controls.TextBox
    Friend WithEvents ExcelCopyItem As System.Windows.Controls.MenuItem
    Friend WithEvents ExcelPasteItem As System.Windows.Controls.MenuItem
    Friend WithEvents ExcelPasteValue As System.Windows.Controls.MenuItem
    Friend WithEvents ExcelMergeItem As System.Windows.Controls.MenuItem
    Friend WithEvents ExcelClearItem As System.Windows.Controls.MenuItem
    Friend WithEvents ExcelSR As System.Windows.Controls.Separator
    Friend WithEvents ExcelUpItem As System.Windows.Controls.MenuItem
    Friend WithEvents ExcelDownItem As System.Windows.Controls.MenuItem
    Friend WithEvents DeBugText As System.Windows.Controls.TextBox
    Friend WithEvents StackPanel1 As System.Windows.Controls.StackPanel
    Friend WithEvents B_SaveSize As System.Windows.Controls.Button
    Friend WithEvents B_DeBug As System.Windows.Controls.Button
    Friend WithEvents B_Save As System.Windows.Controls.Button
    Friend WithEvents B_SaveNew As System.Windows.Controls.Button
    Friend WithEvents B_Submit As System.Windows.Controls.Button
    Friend WithEvents B_Back As System.Windows.Controls.Button
    Friend WithEvents B_Prog As System.Windows.Controls.Button
    Friend WithEvents B_Print As System.Windows.Controls.Button
    Friend WithEvents B_PrintPreview As System.Windows.Controls.Button
    Friend WithEvents B_Outpt As System.Windows.Controls.Button
    Friend WithEvents B_Camera As System.Windows.Controls.Button
    Friend WithEvents B_Pic As System.Windows.Controls.Button
    Friend WithEvents B_File As System.Windows.Controls.Button
    Friend WithEvents B_InsertRow As System.Windows.Controls.Button
    Friend WithEvents B_InsertRowS As System.Windows.Controls.Button
    Friend WithEvents B_DeleteRow As System.Windows.Controls.Button
    Friend WithEvents B_Find As System.Windows.Controls.Button
    Friend WithEvents BackImg As System.Windows.Controls.Image
    Friend WithEvents LoadJD As System.Windows.Controls.TextBlock
    Friend WithEvents LoadPB As C1.WPF.C1ProgressBar
    Friend WithEvents CameraVideo As System.Windows.Shapes.Rectangle
    Friend WithEvents DatePanel As System.Windows.Controls.Grid
    Friend WithEvents DateTimePicker As C1.WPF.DateTimeEditors.C1DateTimePicker
    Friend WithEvents DateEnter As System.Windows.Controls.Button
    Friend WithEvents ComboPanel As System.Windows.Controls.Grid
    Friend WithEvents T_Input As C1.WPF.C1TextBoxBase
    Friend WithEvents ComboSelect As System.Windows.Controls.ListBox
    Friend WithEvents T_Find As C1.WPF.C1MaskedTextBox
    Friend WithEvents ComboEnter As System.Windows.Controls.Button
    Friend WithEvents ComboClose As System.Windows.Controls.Button
    Friend WithEvents IsTab As System.Windows.Controls.StackPanel
    Friend WithEvents NewRoot As System.Windows.Controls.Grid
    Friend WithEvents B_Close As System.Windows.Controls.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ReportView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Detach at once so that later Loaded events, raised whenever the control re-enters the
        ' visual tree, do not parse parameters and query the database again.
        RemoveHandler Me.Loaded, AddressOf ReportView_Loaded
        ' These module-level collections outlive a single view, so they are emptied before this
        ' report fills them.
        KBModule.GmaBH.Clear()
        KBModule.GmaVA.Clear()
        KBModule.GmaGZ.Clear()
        ' This is Nothing when the control is not hosted by a navigation frame; the public fields
        ' then keep whatever the caller assigned.
        NG = NavigationService.GetNavigationService(Me) '' For US submit, obtain the parent container (Frame) address |''
        If NG IsNot Nothing Then
            ' The query string must hold at least seven name=value pairs in a fixed order, and the
            ' fifth pair is skipped. Example: "RID=R1&TYPE=2&ID=9&JM=x&PL=y&FDID=f&MGID=g" gives
            ' RID "R1" and FDID "f". A pair without "=" throws, and any text after a second "=" is
            ' dropped.
            Dim SFS As String() = NG.Source.OriginalString.Replace("Report/ReportView.xaml?", "").Split("&")
            '' Parameter settings |''
            If SFS.Length >= 7 Then
                RID = SFS(0).Split("=")(1)
                TYPE = SFS(1).Split("=")(1)
                ID = SFS(2).Split("=")(1)
                JM = SFS(3).Split("=")(1)
                FDID = SFS(5).Split("=")(1)
                MGID = SFS(6).Split("=")(1)
            End If
        End If
        ' The guard keeps an existing workbook from being loaded twice.
        If Workbook Is Nothing Then
            ' TYPE is a string compared with a number, so a non-numeric TYPE throws
            ' InvalidCastException here.
            If TYPE = 3 Then IsCloseMsg = True '' Tab pages should not be prompted turn off the page |''
            LoadAllData() '' Load all resources |''
        End If
    End Sub
    Private Sub LoadAllData()
        ' The bar stays indeterminate until the load either fails or goes on to build the page.
        LoadPB.IsIndeterminate = True
        KBModule.ClearCmdB()
        ' Each value is placed inside a quoted SQL literal, so single quotes are doubled. The
        ' thirteen statements must keep this order, because results are taken by position 0 to 12
        ' below.
        KBModule.SQL = "SELECT TID,TABLENAME,TABLEALIAS,TABLETYPE,TABLESHEET,MERGEAREA,ISNOTSAVE,ISCONST,KEYTIPS,'' AS TEMPNAME,NOTRC FROM SYS_TABLE WHERE RID='" & Replace(RID, "'", "''") & "' ORDER BY TABLETYPE,SEQ;" '' Table |''
        KBModule.SQL &= "SELECT * FROM SYS_TEMPLATE WHERE RID='" & Replace(RID, "'", "''") & "';" '' Template |''
        KBModule.SQL &= "SELECT * FROM SYS_VIEW_TABLEFIELD WHERE RID='" & Replace(RID, "'", "''") & "' ORDER BY TABLETYPE,SEQ;" '' Field |''
        KBModule.SQL &= "SELECT FIELDNAME,HYPERLINK FROM SYS_VIEW_TABLEFIELD WHERE HYPERLINK<>'' AND RID='" & Replace(RID, "'", "''") & "' ORDER BY SEQ;" '' Link information |''
        KBModule.SQL &= "SELECT * FROM SYS_FIELD_EV WHERE  RID='" & Replace(RID, "'", "''") & "' AND UUID='" & Replace(KBModule.UUID, "'", "''") & "';" '' SYS_FIELD_EV |''
        ' The condition 1=2 returns no rows, only the column layout, which gives an empty table
        ' that images can be added to later.
        KBModule.SQL &= "SELECT '' AS FIELDADDRESS,'' AS FIELDNAME,FILES AS IMGDATA,'' AS FILEID FROM SYS_TEMPLATE WHERE 1=2;" '' Image on standby |''
        KBModule.SQL &= "SELECT * FROM SYS_FORMULA WHERE ISENABLE='1' AND RID='" & Replace(RID, "'", "''") & "' ORDER BY SEQ;" '' Formula |''
        KBModule.SQL &= "SELECT * FROM SYS_VIEW_FORMULA_LIST WHERE RID='" & Replace(RID, "'", "''") & "' AND CHAGEFIELD='1' ORDER BY ID;" '' Formula a list of changes in field |''
        KBModule.SQL &= "SELECT * FROM SYS_VIEW_FORMULA_TABLE WHERE RID='" & Replace(RID, "'", "''") & "';" '' Formulas table |''
        KBModule.SQL &= "SELECT REPORTADD,REPORTOUT,REPORTPRINT,REPORTEDIT FROM SYS_PURVIEW WHERE (UUID='" & Replace(KBModule.UUID, "'", "''") & "' OR UUID IN (SELECT UGID FROM SYS_USERS_LINK WHERE UUID='" & Replace(KBModule.UUID, "'", "''") & "')) AND RID='" & Replace(RID, "'", "''") & "';" '' Current user operates in this report permissions |''
        KBModule.SQL &= "SELECT * FROM T_0;" '' Current user information |''
        KBModule.SQL &= "SELECT * FROM SYS_VIEW_USER WHERE UUID='" & Replace(AUID, "'", "''") & "';" '' Current operator information |''
        KBModule.SQL &= "SELECT RRID FROM SYS_FLOWDETAIL WHERE RID='" & Replace(RID, "'", "''") & "' AND RRID='" & Replace(ID, "'", "''") & "';" '' No approval record, record belongs to review, other belongs to |''
        ' CDbl still converts TYPE here, so a non-numeric TYPE fails before any query runs.
        Select Case CDbl(TYPE)
        End Select
        CmdB.CommandText = KBModule.SQL
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        ' All thirteen statements run as one batch, so a single error message covers the whole
        ' batch.
        Dim E = CmdB.Execute() '' Executed |''
        If E.ErrMsg = "" Then
            ' These names must match the statement order above. A reordered query would attach
            ' data under the wrong name without any error.
            E.ReaderDataSet(0).TableName = "SYS_TABLE" : Ds.Tables.Add(E.ReaderDataSet(0))
            E.ReaderDataSet(1).TableName = "SYS_TEMPLATE" : Ds.Tables.Add(E.ReaderDataSet(1))
            E.ReaderDataSet(2).TableName = "SYS_TABLEFIELD" : Ds.Tables.Add(E.ReaderDataSet(2))
            E.ReaderDataSet(3).TableName = "SYS_HYPERLINK" : Ds.Tables.Add(E.ReaderDataSet(3))
            E.ReaderDataSet(4).TableName = "SYS_FIELD_EV" : Ds.Tables.Add(E.ReaderDataSet(4))
            E.ReaderDataSet(5).TableName = "SYS_IMAGE" : Ds.Tables.Add(E.ReaderDataSet(5))
            E.ReaderDataSet(6).TableName = "SYS_FORMULA" : Ds.Tables.Add(E.ReaderDataSet(6))
            E.ReaderDataSet(7).TableName = "SYS_VIEW_FORMULA_LIST" : Ds.Tables.Add(E.ReaderDataSet(7))
            E.ReaderDataSet(8).TableName = "SYS_VIEW_FORMULA_TABLE" : Ds.Tables.Add(E.ReaderDataSet(8))
            E.ReaderDataSet(9).TableName = "SYS_PURVIEW" : Ds.Tables.Add(E.ReaderDataSet(9))
            E.ReaderDataSet(10).TableName = "SYSOBJECTS" : Ds.Tables.Add(E.ReaderDataSet(10))
            E.ReaderDataSet(11).TableName = "SYS_USER" : Ds.Tables.Add(E.ReaderDataSet(11))
            E.ReaderDataSet(12).TableName = "SYS_FLOWDETAIL" : Ds.Tables.Add(E.ReaderDataSet(12))
            E.ReaderDataSet = Nothing : E = Nothing
            ' Only types 2 and 3 read record data, and only when the report has at least one
            ' table.
            If (TYPE = 2 OrElse TYPE = 3) And Ds.Tables("SYS_TABLE").Rows.Count > 0 Then
                '' 驱动表 |''
                KBModule.SQL = ""
                ' One statement is added per SYS_TABLE row, in TABLETYPE then SEQ order. Type 1
                ' tables are read without ordering, and every other table is sorted by SEQ so its
                ' detail rows keep their line order.
                For Ti As Integer = 1 To Ds.Tables("SYS_TABLE").Rows.Count
                    Dim TN As String = Ds.Tables("SYS_TABLE").Rows(Ti - 1).Item("TABLENAME").ToString()
                    If CInt(Ds.Tables("SYS_TABLE").Rows(Ti - 1).Item("TABLETYPE")) = 1 Then
                        KBModule.SQL &= "SELECT * FROM " & TN & " WHERE ID='" & Replace(ID, "'", "''") & "';"
                    Else
                        KBModule.SQL &= "SELECT * FROM " & TN & " WHERE ID='" & Replace(ID, "'", "''") & "' ORDER BY SEQ;"
                    End If
                Next
                If KBModule.SQL <> "" Then
                    KBModule.ClearCmdB()
                    ' The trailing ";" is cut off the batch. Example: "A;B;" becomes "A;B".
                    CmdB.CommandText = Left(KBModule.SQL, KBModule.SQL.Length - 1)
                    CmdB.CommandType = DbCommandType.Text
                    CmdB.ExecuteType = DbExecuteType.Reader
                    Dim E1 = CmdB.Execute() '' Executed |''
                    If E1.ErrMsg = "" Then
                        ' Result sets are named by position, so the nth result must belong to the
                        ' nth SYS_TABLE row.
                        If E1.ReaderDataSet.Count > 0 Then
                            For Ti As Integer = 1 To E1.ReaderDataSet.Count
                                E1.ReaderDataSet(Ti - 1).TableName = Ds.Tables("SYS_TABLE").Rows(Ti - 1).Item("TABLENAME").ToString()
                                Ds.Tables.Add(E1.ReaderDataSet(Ti - 1))
                            Next
                        Else
                            E1.ReaderResult.TableName = Ds.Tables("SYS_TABLE").Rows(0).Item("TABLENAME").ToString()
                            Ds.Tables.Add(E1.ReaderResult)
                        End If
                        ' The reader results are dropped once they have been copied into Ds.
                        E1.ReaderResult = Nothing : E1.ReaderDataSet = Nothing : E1 = Nothing
                    Else
                        ' After this error, loading still continues to the formula scan and
                        ' LoadPage, just without the record tables.
                        LoadPB.IsIndeterminate = False
                        C1.WPF.C1MessageBox.Show(E1.ErrMsg, KBModule.MsgT3 & "E2001", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
                    End If
                End If
            End If
            '' Whether to change |''
            '' Each formula table change must be directly executed without some change due to the first run is changed during the change is performed, changes not performed if the change is not the first run, directly analysis preload value |''
            WhereList = New Collection()
            ' WhereList collects the non-empty FORMULAWHERE conditions of formulas flagged
            ' EXECCHANGE.
            For Fi As Integer = 1 To Ds.Tables("SYS_FORMULA").Rows.Count
                If Ds.Tables("SYS_FORMULA").Rows(Fi - 1).Item("EXECCHANGE") Then
                    If Ds.Tables("SYS_FORMULA").Rows(Fi - 1).Item("FORMULAWHERE") IsNot Nothing AndAlso Ds.Tables("SYS_FORMULA").Rows(Fi - 1).Item("FORMULAWHERE") <> "" Then
                        WhereList.Add(Ds.Tables("SYS_FORMULA").Rows(Fi - 1).Item("FORMULAWHERE").ToString()) '' Condition Rules |''
                    End If
                    ' Change becomes True whenever any formula is flagged EXECCHANGE, whether or
                    ' not that formula has a condition.
                    Change = True '' Change label |''
                End If
            Next
            ' The page is built only after every table it reads has been added to Ds.
            LoadPage() '' Loading page |''
        Else
            ' When the first batch fails, LoadPage is never called, and the view shows only the
            ' error message.
            LoadPB.IsIndeterminate = False
            C1.WPF.C1MessageBox.Show(E.ErrMsg, KBModule.MsgT3 & "E2039", C1.WPF.C1MessageBoxButton.OK, C1.WPF.C1MessageBoxIcon.Error)
        End If
    End Sub
End Class
