Imports System.IO
Imports System.Data.Wpf.Sqlite
Imports WelviTo
Imports Xunit

''' <summary>
''' The global module through the built program. Each test opens its own copy of the shipped
''' database through KBModule.ConnDB, as the program finds it after CreateDB: Data\Db.txt names the
''' file in Data. The module's state is global, so these tests run one at a time.
''' </summary>
<Collection("KBModule")>
Public Class KBModuleTests
    Implements IDisposable

    Private Const Admin As String = "0e6c2110-37a6-40e0-8fd9-a82edad11bae"
    Private ReadOnly OldDir As String = Directory.GetCurrentDirectory()
    Private ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "welvito-kbmodule-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Home, "Data"))
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Data", "kbdb.db"), Path.Combine(Home, "Data", "1000000.db"))
        File.WriteAllText(Path.Combine(Home, "Data", "Db.txt"), "1000000.db")
        Directory.SetCurrentDirectory(Home)
        KBModule.UUID = ""
        KBModule.UserName = ""
        KBModule.ConnDB()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(OldDir)
        Try
            Directory.Delete(Home, True)
        Catch ex As IOException
        End Try
    End Sub

    Private Shared Function Read(ByVal Text As String) As DataTable
        KBModule.ClearCmdB()
        KBModule.CmdB.CommandText = Text
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        Dim R As DbCommandExecuteResult = KBModule.CmdB.Execute()
        Assert.Equal("", R.ErrMsg)
        Return R.ReaderResult
    End Function

    <Fact>
    Public Sub ConnDB_OpensTheFileDbTxtNames_AndCmdBReadsThroughIt()
        ' Only the named copy is in Data, so any other file would be a new, empty database.
        Dim T As DataTable = Read("SELECT MAXID FROM SYS_SYSTEM WHERE SID=3")
        Assert.Equal(1, T.Rows.Count)
        ' The shipped database holds the version this program expects, or the login upgrades or refuses it.
        Assert.Equal(CLng(KBModule.VerNum), CLng(T.Rows(0)("MAXID")))
    End Sub

    <Fact>
    Public Sub HomeTiles_BulletinAndTaskShipEnabled_InsideTheHomeGrid()
        ' Home builds one tile per SYS_PLUGIN row with ISENABLE='1', by SEQ; ChildHomeSet neither adds nor deletes these two.
        Dim T As DataTable = Read("SELECT PLUGINTYPE,SEQ,ROWS,ROWC,COLS,COLC FROM SYS_PLUGIN WHERE ISENABLE='1' ORDER BY SEQ")
        Assert.Equal({"BULLETIN|1", "TASK|2"}, From R As DataRow In T.Rows Select CStr(R("PLUGINTYPE")) & "|" & CStr(R("SEQ")))
        Dim Rows As Long = CLng(Read("SELECT COUNT(*) AS N FROM SYS_HOME_GRID WHERE TYPE='ROW'").Rows(0)("N"))
        Dim Cols As Long = CLng(Read("SELECT COUNT(*) AS N FROM SYS_HOME_GRID WHERE TYPE='COL'").Rows(0)("N"))
        For Each R As DataRow In T.Rows
            Assert.InRange(CLng(R("ROWS")), 1L, Rows - CLng(R("ROWC")) + 1)
            Assert.InRange(CLng(R("COLS")), 1L, Cols - CLng(R("COLC")) + 1)
        Next
    End Sub

    <Fact>
    Public Sub ClearCmdB_LeavesNoParametersOrItemsOfTheLastCommand()
        KBModule.CmdB.Parameters.AddWithValue("@X", 1)
        KBModule.CmdB.Transaction.Add(New TransactionItem With {.CommandText = "DELETE FROM SYS_HOME_GRID"})
        KBModule.ClearCmdB()
        KBModule.CmdB.CommandText = "SELECT COUNT(*) AS N FROM SYS_HOME_GRID"
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        Dim R As DbCommandExecuteResult = KBModule.CmdB.Execute()
        Assert.Equal("", R.ErrMsg)
        Assert.Equal(8L, CLng(R.ReaderResult.Rows(0)("N")))
    End Sub

    <Fact>
    Public Sub GetTFID_NamesTablesAndFieldsAboveTheOnesInUse()
        ' T_0 is the shipped user table; the designer names a new field above the highest F_n.
        Assert.Equal("T_1,T_2", KBModule.GetTFID(1, 2))
        Read("INSERT INTO SYS_FIELD(FID,FIELDNAME) VALUES('f','F_7')")
        Assert.Equal("F_8", KBModule.GetTFID(2, 1))
    End Sub

    <Fact>
    Public Sub CopyByName_ChildManagesRebuild_KeepsAMovedFieldsValues()
        ' A cross table as it stood (数量 F_1, then 金额 F_2), made again with 金额 moved up, as ChildManage's Save makes it.
        Read("CREATE TABLE T_9_old (ID VARCHAR(50), SEQ INT, F_X INT, F_Y INT,F_1 INTEGER(18,0),F_2 INTEGER(18,2))")
        Read("INSERT INTO T_9_old VALUES('r',1,2,4,3,12.5)")
        Dim Create As String = "CREATE TABLE 'T_9' (ID VARCHAR(50), SEQ INT, F_X INT, F_Y INT,F_2 INTEGER(18,2),F_1 INTEGER(18,0)"
        Read(Create & ")")
        Read(KBModule.CopyByName(Create, "T_9", "T_9_old"))
        Dim R As DataRow = Read("SELECT * FROM T_9").Rows(0)
        Assert.Equal({"r", "1", "2", "4", "3", "12.5"}, From C In {"ID", "SEQ", "F_X", "F_Y", "F_1", "F_2"} Select CStr(R(C)))
    End Sub

    <Fact>
    Public Sub WorkFlowEditFields_OfferEachDetailTablesRowInsertAndDelete_AsTheRowButtonsReadThem()
        ' What ChildWorkFlow offers a step to edit (its setting 2), for a template A with a main table T_1 and a detail table (TABLETYPE 2) T_2.
        Read("INSERT INTO SYS_TABLE(TID,RID,TABLENAME,TABLETYPE,SEQ) VALUES('t1','A','T_1',1,10),('t2','A','T_2',2,20)")
        Read("INSERT INTO SYS_FIELD(FID,TID,FIELDNAME,SEQ) VALUES('f1','t1','F_1',10),('f2','t2','F_2',10)")
        KBModule.ClearCmdB()
        KBModule.CmdB.CommandText = WorkFlowEntry.EditFields
        KBModule.CmdB.ExecuteType = DbExecuteType.Reader
        KBModule.CmdB.Parameters.AddWithValue("@RID", "A")
        Dim R As DbCommandExecuteResult = KBModule.CmdB.Execute()
        Assert.Equal("", R.ErrMsg)
        ' ReportView's insert and delete row buttons look for "<TABLENAME>I" and "<TABLENAME>D".
        Assert.Equal({"F_1", "F_2", "T_2I", "T_2D"}, From Row As DataRow In R.ReaderResult.Rows Select CStr(Row(0)))
    End Sub

    <Fact>
    Public Sub TemplateIsApp_KeepsChildPropertysChoiceZeroToFour()
        Read("INSERT INTO SYS_TEMPLATE(RID,ISAPP) VALUES('r',3)")
        Assert.Equal(3L, CLng(Read("SELECT ISAPP FROM SYS_TEMPLATE WHERE RID='r'").Rows(0)("ISAPP")))
    End Sub

    <Fact>
    Public Sub MainTable_AsTheProgramMakesIt_KeepsSaveOrdersSEQAfterID_AsADetailTable()
        ' The designer, the template import and the table editor make a main table of these columns; Save order sets its SEQ.
        Dim T As String = KBModule.GetTFID(1, 1)
        KBModule.ClearCmdB()
        KBModule.CmdB.CommandText = "CREATE TABLE " & T & " (" & KBModule.MainTableColumns & ")"
        KBModule.CmdB.ExecuteType = DbExecuteType.NonQuery
        Assert.Equal("", KBModule.CmdB.Execute().ErrMsg)
        Assert.Equal({"ID", "SEQ"}, From R As DataRow In Read("SELECT name FROM pragma_table_info('" & T & "') WHERE cid<2 ORDER BY cid").Rows Select CStr(R("name")))
    End Sub

    <Fact>
    Public Sub EncryptDecrypt_RoundTrip_AndAWrongKeyGivesNothingBack()
        ' AES-256-CBC, key SHA-256 and IV MD5 of the key, Base64: the database helper stores the
        ' administrator's password with the same algorithm.
        Assert.Equal("KnMr+LewwFtn16wzVwfSdg==", KBModule.Encrypt("报表,1.0", "k"))
        Assert.Equal("w/pBszD5X3OYyDtLOil/xQ==", KBModule.Encrypt("admin", ""))
        Dim C As String = KBModule.Encrypt("月报 第3期", "test key")
        Assert.Equal(C, KBModule.Encrypt("月报 第3期", "test key"))
        Assert.Equal("月报 第3期", KBModule.Decrypt(C, "test key"))
        Assert.Equal("", KBModule.Decrypt(C, "another key"))
        Assert.Equal("", KBModule.Decrypt("not base64!", "test key"))
        Assert.Equal("", KBModule.Decrypt("", "test key"))
        ' The login compares Encrypt(login name & password, "") with the stored USERPASS.
        Dim Pass As String = CStr(Read("SELECT USERPASS FROM SYS_USER WHERE LOGINNAME='admin'").Rows(0)("USERPASS"))
        Dim Plain As String = KBModule.Decrypt(Pass, "")
        Assert.StartsWith("admin", Plain)
        Assert.Equal(Pass, KBModule.Encrypt(Plain, ""))
    End Sub

    <Fact>
    Public Sub UserLog_WritesTheRowTheLogPageReads()
        KBModule.UserLog("登录", "no user")
        KBModule.UUID = Admin
        KBModule.UserName = "管理员"
        KBModule.UserLog("登录", "detail 1")
        Dim T As DataTable = Read("SELECT COMPUTERNAME,USERNAME,LOGTYPE,LOGDETAIL,date(LOGDATE)=date('now','localtime') AS TODAY FROM SYS_LOG")
        Assert.Equal(1, T.Rows.Count)
        Assert.Equal(Environment.MachineName, CStr(T.Rows(0)("COMPUTERNAME")))
        Assert.Equal("管理员", CStr(T.Rows(0)("USERNAME")))
        Assert.Equal("登录", CStr(T.Rows(0)("LOGTYPE")))
        Assert.Equal("detail 1", CStr(T.Rows(0)("LOGDETAIL")))
        Assert.Equal(1L, CLng(T.Rows(0)("TODAY")))
    End Sub

    <Fact>
    Public Sub GetVar_ReplacesThePlaceholders()
        KBModule.UUID = "u-1"
        KBModule.UserName = "O'Neil"
        KBModule.UserDeptID = "d-1"
        KBModule.UserDeptName = "销售部"
        KBModule.UserCustomInt1 = 7
        ' One variable, with the value the caller quotes.
        Assert.Equal("ID='x' AND #当前日期", KBModule.GetVar("ID=#传递ID AND #当前日期", "#传递ID", "'x'"))
        ' All built-in ones, as SQL literals that SQLite runs.
        Dim S As String = KBModule.GetVar("SELECT #当前用户ID AS A,#当前用户姓名 AS B,#当前用户部门 AS C,#当前用户部门ID AS D,#当前用户自定义数值1 AS E,#当前日期时间 AS F,#当前日期 AS G,#本月天数 AS H", "", "", "")
        Assert.DoesNotContain("#", S)
        Dim R As DataRow = Read(S).Rows(0)
        Assert.Equal("u-1", CStr(R("A")))
        Assert.Equal("O'Neil", CStr(R("B")))
        Assert.Equal("销售部", CStr(R("C")))
        Assert.Equal("d-1", CStr(R("D")))
        Assert.Equal(7L, CLng(R("E")))
        Assert.Equal(Date.Today, CDate(R("F")).Date)
        Assert.Equal(Format(Date.Today, "yyyy-MM-dd"), CStr(R("G")))
        Assert.Equal(CLng(Date.DaysInMonth(Date.Today.Year, Date.Today.Month)), CLng(R("H")))
        ' A task handled for another user takes that user's fields.
        Assert.Equal("'admin','" & Admin & "'", KBModule.GetVar("#当前用户姓名,#当前用户ID", "", "", Admin))
    End Sub

    <Fact>
    Public Sub DateHelpers_GiveSQLThatRunsOnSqlite()
        Dim R As DataRow = Read("SELECT " & KBModule.GetDateFormat() & " AS D," & KBModule.GetDateTimeFormat() & " AS T," &
                                KBModule.GetFieldDateTimeFormat("'2024-03-05 06:07:08'") & " AS F").Rows(0)
        Assert.Equal(Format(Date.Today, "yyyy-MM-dd"), CStr(R("D")))
        Assert.True(Math.Abs((CDate(R("T")) - Date.Now).TotalMinutes) < 5)
        Assert.Equal("2024-03-05 06:07:08", CStr(R("F")))
        Assert.Equal(Format(Date.Today, "yyyy-MM-dd"), CStr(KBModule.GetServerDate()))
        ' YEAR/MONTH/DAY become SQLite text, as the callers compare it ('2024', '03').
        Dim Y As DataTable = Read(KBModule.GetYMD("SELECT YEAR('2024-03-05 10:00:00') AS Y,Month(date('2024-03-05')) AS M,DAY('2024-03-05') AS D,'TODAY(' AS K WHERE '2024'=YEAR('2024-03-05') AND '03'=MONTH('2024-03-05')"))
        Assert.Equal(1, Y.Rows.Count)
        Assert.Equal("2024", CStr(Y.Rows(0)("Y")))
        Assert.Equal("03", CStr(Y.Rows(0)("M")))
        Assert.Equal("05", CStr(Y.Rows(0)("D")))
        Assert.Equal("TODAY(", CStr(Y.Rows(0)("K")))
    End Sub

    <Fact>
    Public Sub GetServerTime_GivesTheTimeAWorkflowStepKeeps_GetServerDateStaysADate()
        Dim T As String = CStr(KBModule.GetServerTime())
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", T)
        Assert.Matches("^\d{4}-\d\d-\d\d$", CStr(KBModule.GetServerDate()))
        ' A step's SDATE, bound as CreateStartNode and ExecNextNode bind it, reads back with its time.
        KBModule.ClearCmdB()
        KBModule.CmdB.CommandText = "INSERT INTO SYS_FLOWDETAIL(ID,SDATE) VALUES('f1',@SDate)"
        KBModule.CmdB.ExecuteType = DbExecuteType.NonQuery
        KBModule.CmdB.Parameters.AddWithValue("@SDate", CDate(T))
        Assert.Equal("", KBModule.CmdB.Execute().ErrMsg)
        Assert.Equal(T, CStr(Read("SELECT SDATE || '' AS S FROM SYS_FLOWDETAIL WHERE ID='f1'").Rows(0)("S")))
    End Sub
End Class
