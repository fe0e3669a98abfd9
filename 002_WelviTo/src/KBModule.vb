Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.Wpf.Sqlite
Imports C1.WPF
Imports Newtonsoft.Json.Linq
Imports SpreadsheetGear

''' <summary>
''' The program's global module: the shared database command, the session of the logged-in user,
''' the edition, the shell objects the pages share, and the helpers the pages call by bare name.
''' No field initializer here creates a WPF object.
''' </summary>
Public Module KBModule

#Region "数据访问"
    ''' <summary>
    ''' The one command every page fills and runs. ClearCmdB replaces it before each new statement.
    ''' </summary>
    Public CmdB As New DbCommand
    ''' <summary>
    ''' The shared SQL text buffer the pages build their statements in.
    ''' </summary>
    Public SQL As String = ""

    ''' <summary>
    ''' A fresh command for the next statement: no text, Text, NonQuery, no parameters, no
    ''' transaction items.
    ''' </summary>
    Public Sub ClearCmdB()
        CmdB = New DbCommand
    End Sub

    ''' <summary>
    ''' Opens the SQLite file that Data\Db.txt names (CreateDB writes it) as the program's one
    ''' connection, which also registers the SQLite functions, and gives CmdB a fresh command.
    ''' </summary>
    Public Sub ConnDB()
        Dim FileName As String = File.ReadAllText(Path.Combine("Data", "Db.txt")).Trim()
        DbCommand.Open(Path.Combine("Data", FileName))
        ClearCmdB()
    End Sub

    ''' <summary>
    ''' True refuses the statement (the callers then show C_Dict028). Kind 3 is the SQL window, 5 the
    ''' extended check and 11 a formula; all refuse the statements that reach the database's own
    ''' catalogue, as ReportList and ReportView refuse their SQL inline.
    ''' </summary>
    Public Function SQLVerify(ByVal Kind As Integer, ByVal Text As String) As Boolean
        Dim S As String = (Text & "").ToUpper
        Return InStr(S, "MASTER") > 0 OrElse InStr(S, "SYSDATABASES") > 0 OrElse InStr(S, "SYSOBJECTS") > 0
    End Function

    ''' <summary>
    ''' The text shown for a provider message: SQLite's result-code line ("SQL logic error" and the
    ''' like) is dropped and the message itself kept, e.g. "no such column: U.TREEWIDTH".
    ''' </summary>
    Public Function GetErrorCode(ByVal ErrMsg As String) As String
        Dim Lines() As String = Split((ErrMsg & "").Replace(vbCr, ""), vbLf)
        If Lines.Length > 1 AndAlso Lines(1).Trim <> "" Then Return String.Join(" ", Lines, 1, Lines.Length - 1).Trim
        Return (ErrMsg & "").Trim
    End Function

    ''' <summary>
    ''' Count new table names (kind 1) or field names (kind 2), comma separated: T_n above every
    ''' T_n that a table or SYS_TABLE already uses, F_n above every F_n of SYS_FIELD. "" when none
    ''' can be given.
    ''' </summary>
    Public Function GetTFID(ByVal Kind As Integer, ByVal Count As Integer) As String
        If (Kind <> 1 AndAlso Kind <> 2) OrElse Count < 1 Then Return ""
        Dim P As String = If(Kind = 1, "T_", "F_")
        Dim Dt As DataTable = Query(If(Kind = 1, "SELECT name AS N FROM sqlite_master WHERE type='table' UNION SELECT TABLENAME FROM SYS_TABLE", "SELECT FIELDNAME FROM SYS_FIELD"))
        If Dt Is Nothing Then Return ""
        Dim Max As Long = 0, N As Long
        For Each R As DataRow In Dt.Rows
            Dim S As String = CellText(R(0))
            If S.StartsWith(P, StringComparison.OrdinalIgnoreCase) AndAlso Long.TryParse(S.Substring(2), N) AndAlso N > Max Then Max = N
        Next
        Dim Names(Count - 1) As String
        For I As Integer = 1 To Count
            Names(I - 1) = P & (Max + I).ToString
        Next
        Return String.Join(",", Names)
    End Function

    ''' <summary>
    ''' The fixed leading columns of a template's main table, as the designer, the template import
    ''' and the template copy make it: SEQ (the saved record order) sits after ID, where a detail table has it.
    ''' </summary>
    Public Const MainTableColumns As String = "ID VARCHAR(50),SEQ INT,CUID VARCHAR(50),CDID VARCHAR(50),CUNAME VARCHAR(50),CDATE DATETIME,EUID VARCHAR(50),EUNAME VARCHAR(50),EDATE DATETIME,WFID VARCHAR(50),REPORTLOCK BIT,REPORTEDIT BIT"

    ''' <summary>
    ''' A right (REPORTVIEW, REPORTEDIT, REPORTDEL) as its level: 0 全部, 1 本部门, 2 本部门及下级部门,
    ''' 3 本人, 4 无权限. Stored levels are numbers or these texts; anything else has no right.
    ''' </summary>
    Public Function GetPurviewInt(ByVal Value As Object) As Integer
        Dim S As String = CellText(Value).Trim
        If IsNumeric(S) Then Return CInt(S)
        Select Case S
            Case "全部" : Return 0
            Case "本部门" : Return 1
            Case "本部门及下级部门" : Return 2
            Case "本人" : Return 3
        End Select
        Return 4
    End Function

    ''' <summary>
    ''' The current date as the database gives it, as "yyyy-MM-dd".
    ''' </summary>
    Public Function GetServerDate() As Object
        Dim Dt As DataTable = Query("SELECT " & GetDateFormat())
        If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then Return Format(Now, "yyyy-MM-dd")
        Return CellText(Dt.Rows(0)(0))
    End Function

    ''' <summary>
    ''' The current date and time as the database gives it, as "yyyy-MM-dd HH:mm:ss": the time
    ''' workflow steps (SYS_FLOWDETAIL SDATE, TDATE) and #当前日期时间 take.
    ''' </summary>
    Public Function GetServerTime() As Object
        Dim Dt As DataTable = Query("SELECT " & GetDateTimeFormat())
        If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then Return Format(Now, "yyyy-MM-dd HH:mm:ss")
        Return CellText(Dt.Rows(0)(0))
    End Function

    ''' <summary>
    ''' Whether the logged-in user may design, copy or delete the template: the administrator, or a
    ''' user named in the designer list (UUID) of the template, whatever its kind.
    ''' </summary>
    Public Function GetTempUID(ByVal RID As String) As Boolean
        If UUID = "" Then Return False
        If UUID = "0e6c2110-37a6-40e0-8fd9-a82edad11bae" Then Return True
        Dim Dt As DataTable = Query("SELECT UUID FROM SYS_VIEW_TEMPLATE WHERE RID=@RID", "@RID", RID)
        If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then Return False
        Return InStr(CellText(Dt.Rows(0)("UUID")), UUID) > 0
    End Function

    ''' <summary>
    ''' The template's window: {WINDOWW, WINDOWH, ISMAXWINDOW, TEMPLATENAME}; {"0", "0"} when the
    ''' template can't be read.
    ''' </summary>
    Public Function GetWindowWH(ByVal RID As String) As String()
        Dim Dt As DataTable = Query("SELECT WINDOWW,WINDOWH,ISMAXWINDOW,TEMPLATENAME FROM SYS_TEMPLATE WHERE RID=@RID", "@RID", RID)
        If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then Return New String() {"0", "0"}
        Dim R As DataRow = Dt.Rows(0)
        Return New String() {Val(CellText(R("WINDOWW"))).ToString, Val(CellText(R("WINDOWH"))).ToString, (CellText(R("ISMAXWINDOW")).ToUpper = "TRUE" OrElse CellText(R("ISMAXWINDOW")) = "1").ToString, CellText(R("TEMPLATENAME"))}
    End Function

    ''' <summary>
    ''' Runs one SELECT on its own command, so CmdB keeps what its caller set. Nothing on error.
    ''' Params are name, value pairs.
    ''' </summary>
    Friend Function Query(ByVal Text As String, ByVal ParamArray Params() As Object) As DataTable
        Dim C As New DbCommand
        C.CommandText = Text
        C.CommandType = DbCommandType.Text
        C.ExecuteType = DbExecuteType.Reader
        For I As Integer = 0 To Params.Length - 2 Step 2
            C.Parameters.AddWithValue(CStr(Params(I)), Params(I + 1))
        Next
        Dim R As DbCommandExecuteResult = C.Execute()
        If R.ErrMsg <> "" Then Return Nothing
        Return R.ReaderResult
    End Function

    ''' <summary>
    ''' A row value as text: NULL (DBNull or Nothing) is "".
    ''' </summary>
    Private Function CellText(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return Value.ToString
    End Function
#End Region

#Region "SQL 方言（SQLite）"
    ''' <summary>
    ''' SQL for the current date, e.g. SELECT ... AS RQ.
    ''' </summary>
    Public Function GetDateFormat() As String
        Return "date('now','localtime')"
    End Function

    ''' <summary>
    ''' SQL for the current date and time ("yyyy-MM-dd HH:mm:ss").
    ''' </summary>
    Public Function GetDateTimeFormat() As String
        Return "datetime('now','localtime')"
    End Function

    ''' <summary>
    ''' SQL that shows a date column as "yyyy-MM-dd HH:mm:ss" text.
    ''' </summary>
    Public Function GetFieldDateTimeFormat(ByVal Field As String) As String
        Return "strftime('%Y-%m-%d %H:%M:%S'," & Field & ")"
    End Function

    ''' <summary>
    ''' Rewrites YEAR(x), MONTH(x) and DAY(x) as strftime('%Y', x), ('%m', x), ('%d', x): four-digit
    ''' year, two-digit month and day text, as the callers compare them ('2024', '03'). AsNumber casts
    ''' each to INTEGER (2024, 3), as SQL Server's functions give them to a report formula.
    ''' </summary>
    Public Function GetYMD(ByVal Text As String, Optional ByVal AsNumber As Boolean = False) As String
        If Text Is Nothing Then Return ""
        Dim Parts() As String = {"YEAR", "%Y", "MONTH", "%m", "DAY", "%d"}
        For P As Integer = 0 To Parts.Length - 1 Step 2
            Dim Start As Integer = 0
            Do
                Dim At As Integer = Text.IndexOf(Parts(P) & "(", Start, StringComparison.OrdinalIgnoreCase)
                If At < 0 Then Exit Do
                Dim Open As Integer = At + Parts(P).Length
                ' Only the whole word: TODAY( or BIRTHDAY( stay as they are.
                If At > 0 AndAlso (Char.IsLetterOrDigit(Text(At - 1)) OrElse Text(At - 1) = "_"c) Then
                    Start = Open
                    Continue Do
                End If
                Dim Depth As Integer = 0, Close As Integer = -1
                For I As Integer = Open To Text.Length - 1
                    If Text(I) = "("c Then Depth += 1
                    If Text(I) = ")"c Then
                        Depth -= 1
                        If Depth = 0 Then Close = I : Exit For
                    End If
                Next
                If Close < 0 Then Exit Do
                Dim Arg As String = Text.Substring(Open + 1, Close - Open - 1)
                Dim Repl As String = "strftime('" & Parts(P + 1) & "'," & Arg & ")"
                If AsNumber Then Repl = "CAST(" & Repl & " AS INTEGER)"
                Text = Text.Substring(0, At) & Repl & Text.Substring(Close + 1)
                Start = At + 1
            Loop
        Next
        Return Text
    End Function

    ''' <summary>
    ''' A Format mask of Len zeros, for zero-padded numbers.
    ''' </summary>
    Public Function GetZero(ByVal Len As Integer) As String
        Return New String("0"c, Math.Max(Len, 0))
    End Function

    ''' <summary>
    ''' INSERT INTO Table(columns) SELECT columns FROM Old, with the columns Create makes (a CREATE
    ''' TABLE text up to its last column, as ChildManage builds it), each copied by its name.
    ''' </summary>
    Public Function CopyByName(ByVal Create As String, ByVal Table As String, ByVal Old As String) As String
        Dim Cols As String = String.Join(",", From M As RegularExpressions.Match In RegularExpressions.Regex.Matches(Create, "[(,]\s*(\w+)\s") Select M.Groups(1).Value)
        Return "INSERT INTO " + Table + "(" + Cols + ") SELECT " + Cols + " FROM " + Old
    End Function

    ''' <summary>
    ''' The date the program works with: SYS_BASIS RQ at start-up, refreshed by the automatic numbers.
    ''' </summary>
    Public CurrentDate As Object
#End Region

#Region "消息标题"
    Public MsgT1 As String = ""
    Public MsgT2 As String = ""
    Public MsgT3 As String = ""
#End Region

#Region "日志与错误"
    ''' <summary>
    ''' Writes the SYS_LOG row the log page reads. Nothing is written without a logged-in user, and
    ''' nothing is thrown (it also runs at exit, connected or not).
    ''' </summary>
    Public Sub UserLog(ByVal LogType As Object, ByVal Detail As String)
        Try
            If UUID = "" Then Exit Sub
            Dim C As New DbCommand
            C.CommandText = "INSERT INTO SYS_LOG(COMPUTERNAME,USERNAME,LOGTYPE,LOGDATE,LOGDETAIL) VALUES(@COMPUTERNAME,@USERNAME,@LOGTYPE," & GetDateTimeFormat() & ",@LOGDETAIL)"
            C.CommandType = DbCommandType.Text
            C.ExecuteType = DbExecuteType.NonQuery
            C.Parameters.AddWithValue("@COMPUTERNAME", Environment.MachineName)
            C.Parameters.AddWithValue("@USERNAME", UserName)
            C.Parameters.AddWithValue("@LOGTYPE", CellText(LogType))
            C.Parameters.AddWithValue("@LOGDETAIL", Detail & "")
            C.Execute()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the error window (ChildError) with the code and name, the message and the failing SQL.
    ''' </summary>
    Public Sub ChildErrorShow(ByVal Title As String, ByVal Message As String, ByVal SQLText As String)
        Dim C As New C1Window
        Dim CP As New ChildError
        C.Style = Application.Current.Resources("C1WindowStyle")
        C.Header = MsgT3
        CP.W = C
        CP.ErrorTtile.Text = Title
        CP.ErrorContents.Text = Message
        CP.SQLContents.Text = SQLText
        C.Content = CP
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.IsResizable = False
        C.CenterOnScreen()
        C.ShowModal()
    End Sub
#End Region

#Region "当前用户（登录时设置）"
    Public UUID As String = ""
    Public UserName As String = ""
    Public UserLogin As String = ""
    Public UserDeptID As String = ""
    Public UserDeptName As String = ""
    Public SuperDeptID As String = ""
    ''' <summary>
    ''' The user's sub-departments as an SQL IN list, e.g. 'd1','d2','NO'.
    ''' </summary>
    Public LowerDeptID As String = "'NO'"
    Public Company As String = ""
    Public UserManage As Boolean
    Public UserDesign As Boolean
    Public UserBulletin As Boolean
    Public UserSound As Object
    Public UserWidth As Double
    Public ModuleWidth As String = ""
    Public UserHeight As Integer
    Public UserMobile As String = ""
    Public UserMail As String = ""
    Public UserCustomText1 As String = ""
    Public UserCustomText2 As String = ""
    Public UserCustomText3 As String = ""
    Public UserCustomText4 As String = ""
    Public UserCustomText5 As String = ""
    Public UserCustomInt1 As Integer
    Public UserCustomInt2 As Integer
    Public UserCustomDate1 As Date
    Public UserCustomDate2 As Date
    Public DeptCustomText1 As String = ""
    Public DeptCustomText2 As String = ""
    Public DeptCustomText3 As String = ""
#End Region

#Region "版本与系统设置"
    ''' <summary>
    ''' The database kind of an edition.
    ''' </summary>
    Public Enum LicVer
        Sqlite = 1
        Sqlserver = 2
    End Enum

    ''' <summary>
    ''' The editions; 3 is the professional one.
    ''' </summary>
    Public Enum VersionID
        基础版 = 1
        个人版 = 2
        专业版 = 3
        社交版 = 4
    End Enum

    ''' <summary>
    ''' This build's edition: the SQLite one.
    ''' </summary>
    Public Const VerID As Integer = LicVer.Sqlite
    ''' <summary>
    ''' The database version this program expects in SYS_SYSTEM SID=3 MAXID. A lower one is
    ''' upgraded from Data\update.json at login, a higher one refused.
    ''' </summary>
    Public Const VerNum As Integer = 1
    ''' <summary>
    ''' The culture name of the interface, from the resource Sys_Language.
    ''' </summary>
    Public SysLang As String = ""
    ''' <summary>
    ''' The licence (SYS_BASIS ID 5): number and name.
    ''' </summary>
    Public XmNum As String = ""
    Public XmName As String = ""
    Public UserDemo As Boolean
    Public KBOnline As Boolean
    Public UserTaskAgent As Boolean
    Public UserModule As Boolean
    Public PassLen As Integer
    ''' <summary>
    ''' "a,b": a = "1" locks a user after four wrong passwords, b = "0" exempts the administrator.
    ''' </summary>
    Public UserLock As String = ""
    Public CustomHelp As String = ""
    Public HelpUrl As String = ""
    ''' <summary>
    ''' Which contact set the About box shows; 0 picks one at random.
    ''' </summary>
    Public KF As Integer = 0

    ''' <summary>
    ''' The version text: 0 for the About box, 1 for the login window.
    ''' </summary>
    Public Function GetVerInfo(ByVal Kind As Integer) As String
        Dim S As String = [Enum].GetName(GetType(VersionID), VerID) & " V" & VerNum.ToString
        If Kind = 0 Then Return "版本：" & S
        Return S
    End Function

    ''' <summary>
    ''' The licence text of the About box.
    ''' </summary>
    Public Function GetTemplate() As String
        Return "授权：" & XmName & If(XmNum <> "", "（" & XmNum & "）", "")
    End Function
#End Region

#Region "主窗体对象"
    ''' <summary>
    ''' The bar that holds minimised windows (MainWindow.MinToolBar).
    ''' </summary>
    Public MTB As StackPanel
    ''' <summary>
    ''' The banner button now selected.
    ''' </summary>
    Public RB As RadioButton
    ''' <summary>
    ''' The current-user label (MainWindow.CurrentUser).
    ''' </summary>
    Public DQYH As TextBlock
    ''' <summary>
    ''' The reminder popup (MainWindow.PopTip).
    ''' </summary>
    Public PTB As Grid
    ''' <summary>
    ''' The one task-list window's content; Nothing when it is closed.
    ''' </summary>
    Public ChildTL As ChildTaskList
    ''' <summary>
    ''' News items, each with "id" and "title".
    ''' </summary>
    Public NEWS As New JArray
    ''' <summary>
    ''' Set when a shape action has opened something.
    ''' </summary>
    Public IsOpen As Boolean

    ''' <summary>
    ''' Marks the banner button Sender as the current one (the banner buttons are one radio group).
    ''' Any other sender (the Application, from the unhandled-error handler) changes nothing.
    ''' </summary>
    Public Sub BannerSel(ByVal Sender As Object, ByVal Mode As Integer)
        Dim B As RadioButton = TryCast(Sender, RadioButton)
        If B Is Nothing Then Exit Sub
        B.IsChecked = (Mode = 1)
        RB = B
    End Sub

    ''' <summary>
    ''' Docks a minimised window into MTB as a button that restores it, and undocks it again.
    ''' </summary>
    Public Sub WindowStateChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs(Of C1WindowState))
        Dim W As C1Window = TryCast(sender, C1Window)
        If W Is Nothing OrElse MTB Is Nothing Then Exit Sub
        If e.NewValue = C1WindowState.Minimized Then
            If MTBButton(W) Is Nothing Then
                Dim B As New Button With {.Content = W.Header, .Tag = W, .Margin = New Thickness(2, 0, 2, 0)}
                AddHandler B.Click, Sub(s1, e1) W.WindowState = C1WindowState.Floating
                MTB.Children.Add(B)
            End If
            W.Visibility = Visibility.Collapsed
        Else
            MTBClosed(W, EventArgs.Empty)
            W.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Removes a closed window's button from MTB.
    ''' </summary>
    Public Sub MTBClosed(ByVal sender As Object, ByVal e As EventArgs)
        If MTB Is Nothing Then Exit Sub
        Dim B As Button = MTBButton(sender)
        If B IsNot Nothing Then MTB.Children.Remove(B)
    End Sub

    Private Function MTBButton(ByVal W As Object) As Button
        For Each B As Object In MTB.Children
            If TypeOf B Is Button AndAlso CType(B, Button).Tag Is W Then Return B
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the news list into NEWS and shows the red dot when an item is still unread (not in
    ''' SYS_NEWS). The list's address is the setting NewsUrl in Config.txt (JSON: [{"id","title"}]);
    ''' without it nothing is requested.
    ''' </summary>
    Public Sub GetNews(ByVal Dot As System.Windows.Shapes.Ellipse, ByVal Label As Label)
        NEWS = New JArray
        Dim Url As String = ""
        If File.Exists("Config.txt") Then
            Dim J As JObject = JObject.Parse(File.ReadAllText("Config.txt"))
            If J("NewsUrl") IsNot Nothing Then Url = CStr(J("NewsUrl"))
        End If
        If Url = "" Then Exit Sub
        Dim WC As New System.Net.WebClient With {.Encoding = Encoding.UTF8}
        AddHandler WC.DownloadStringCompleted, Sub(s, e)
                                                   If e.Error IsNot Nothing Then Exit Sub
                                                   Try
                                                       Dim Read As DataTable = Query("SELECT ID FROM SYS_NEWS")
                                                       For Each Item As JToken In JArray.Parse(e.Result)
                                                           Dim ID As String = CStr(Item("id"))
                                                           If Read Is Nothing OrElse Not Read.Rows.Any(Function(R) CellText(R("ID")) = ID) Then NEWS.Add(Item)
                                                       Next
                                                       If NEWS.Count > 0 Then Dot.Visibility = Visibility.Visible
                                                   Catch ex As Exception
                                                   End Try
                                               End Sub
        WC.DownloadStringAsync(New Uri(Url, UriKind.Absolute))
    End Sub

    ''' <summary>
    ''' Called once at start-up after GetNews. Nothing in the program reads what it would fetch, so
    ''' it fetches nothing and calls no address.
    ''' </summary>
    Public Sub GetKB()
    End Sub
#End Region

#Region "皮肤"
    Private ReadOnly SkinKeys() As String = {"Background1", "Background2", "Background3", "Foreground1", "Foreground2", "Toolsround1", "Toolsround2"}

    ''' <summary>
    ''' Applies a skin: seven "A,R,G,B" groups joined by "|", in the order of SkinKeys.
    ''' </summary>
    Public Sub SetSkin(ByVal Skin As String)
        Dim Groups() As String = Split(Skin & "", "|")
        For I As Integer = 0 To Math.Min(Groups.Length, SkinKeys.Length) - 1
            Dim C() As String = Split(Groups(I), ",")
            If C.Length = 4 Then UpdateColor(SkinKeys(I), System.Windows.Media.Color.FromArgb(CByte(C(0)), CByte(C(1)), CByte(C(2)), CByte(C(3))))
        Next
    End Sub

    ''' <summary>
    ''' Stores the skin in Config.txt under "Skin", which MainWindow.GetSkin reads at start-up.
    ''' </summary>
    Public Sub WriteSkin(ByVal Skin As String)
        Dim J As New JObject
        If File.Exists("Config.txt") Then J = JObject.Parse(File.ReadAllText("Config.txt"))
        J("Skin") = Skin
        File.WriteAllText("Config.txt", Newtonsoft.Json.JsonConvert.SerializeObject(J))
    End Sub

    ''' <summary>
    ''' Sets the colour of the application brush Key.
    ''' </summary>
    Public Sub UpdateColor(ByVal Key As String, ByVal C As System.Windows.Media.Color)
        CType(Application.Current.Resources(Key), SolidColorBrush).Color = C
    End Sub
#End Region

#Region "加密"
    ''' <summary>
    ''' Base64 of AES-256-CBC (PKCS7) over the UTF-8 text; the key bytes are SHA-256 of the UTF-8
    ''' key and the IV is its MD5, so equal input gives equal output (the login compares it in SQL).
    ''' </summary>
    Public Function Encrypt(ByVal Plain As String, ByVal Key As String) As String
        Using A As Aes = CreateAes(Key), E As ICryptoTransform = A.CreateEncryptor()
            Dim B() As Byte = Encoding.UTF8.GetBytes(Plain & "")
            Return System.Convert.ToBase64String(E.TransformFinalBlock(B, 0, B.Length))
        End Using
    End Function

    ''' <summary>
    ''' The inverse of Encrypt; "" when Cipher can't be decrypted with Key.
    ''' </summary>
    Public Function Decrypt(ByVal Cipher As String, ByVal Key As String) As String
        Try
            Using A As Aes = CreateAes(Key), D As ICryptoTransform = A.CreateDecryptor()
                Dim B() As Byte = System.Convert.FromBase64String(Cipher & "")
                Return New UTF8Encoding(False, True).GetString(D.TransformFinalBlock(B, 0, B.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function CreateAes(ByVal Key As String) As Aes
        Dim K() As Byte = Encoding.UTF8.GetBytes(Key & "")
        Dim A As Aes = Aes.Create()
        A.Mode = CipherMode.CBC
        A.Padding = PaddingMode.PKCS7
        Using H As SHA256 = SHA256.Create()
            A.Key = H.ComputeHash(K)
        End Using
        Using H As MD5 = MD5.Create()
            A.IV = H.ComputeHash(K)
        End Using
        Return A
    End Function

    ''' <summary>
    ''' The whole stream from its start as bytes.
    ''' </summary>
    Public Function StreamToBytes(ByVal S As Stream) As Byte()
        If S.CanSeek Then S.Position = 0
        Using M As New MemoryStream
            S.CopyTo(M)
            Return M.ToArray()
        End Using
    End Function
#End Region

#Region "变量替换"
    ''' <summary>
    ''' Replaces #… placeholders in formula or SQL text. With VarName it replaces that one by Value
    ''' (the caller quotes it). Without it, it replaces the built-in variables by SQL literals: the
    ''' date, the day counts, #唯一GUID and the user's and department's fields, those of the user AUID
    ''' when given (a task handled for that user).
    ''' </summary>
    Public Function GetVar(ByVal Text As String, Optional ByVal VarName As String = "", Optional ByVal Value As String = "", Optional ByVal AUID As String = "") As String
        If Text Is Nothing Then Return ""
        If VarName <> "" Then Return Text.Replace(VarName, Value & "")
        If Text.IndexOf("#"c) < 0 Then Return Text
        Dim V As New Dictionary(Of String, String)
        V("#当前日期") = SqlLiteral(Format(Now, "yyyy-MM-dd"))
        V("#当前日期时间") = SqlLiteral(Format(Now, "yyyy-MM-dd HH:mm:ss"))
        V("#本年天数") = If(Date.IsLeapYear(Now.Year), 366, 365).ToString
        V("#本月天数") = Date.DaysInMonth(Now.Year, Now.Month).ToString
        V("#唯一GUID") = SqlLiteral(Guid.NewGuid.ToString)
        Dim U As DataRow = Nothing
        If AUID <> "" AndAlso AUID <> UUID Then
            Dim Dt As DataTable = Query("SELECT U.UUID,U.USERNAME,U.LOGINNAME,U.USERMOBILE,U.USEREMAIL,U.CUSTOMTEXT1,U.CUSTOMTEXT2,U.CUSTOMTEXT3,U.CUSTOMTEXT4,U.CUSTOMTEXT5,U.CUSTOMINT1,U.CUSTOMINT2,U.CUSTOMDATE1,U.CUSTOMDATE2,D.DID,D.DEPTNAME,D.PID,D.DEPTCUSTOMTEXT1,D.DEPTCUSTOMTEXT2,D.DEPTCUSTOMTEXT3 FROM SYS_USER U INNER JOIN SYS_DEPT D ON D.DID=U.DID WHERE U.UUID=@UUID", "@UUID", AUID)
            If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then U = Dt.Rows(0)
        End If
        If U Is Nothing Then
            V("#当前用户ID") = SqlLiteral(UUID)
            V("#当前用户姓名") = SqlLiteral(UserName)
            V("#当前用户账户") = SqlLiteral(UserLogin)
            V("#当前用户手机") = SqlLiteral(UserMobile)
            V("#当前用户邮件") = SqlLiteral(UserMail)
            V("#当前用户部门") = SqlLiteral(UserDeptName)
            V("#当前用户部门ID") = SqlLiteral(UserDeptID)
            V("#当前用户上级部门ID") = SqlLiteral(SuperDeptID)
            V("#当前用户自定义字符1") = SqlLiteral(UserCustomText1)
            V("#当前用户自定义字符2") = SqlLiteral(UserCustomText2)
            V("#当前用户自定义字符3") = SqlLiteral(UserCustomText3)
            V("#当前用户自定义字符4") = SqlLiteral(UserCustomText4)
            V("#当前用户自定义字符5") = SqlLiteral(UserCustomText5)
            V("#当前用户自定义数值1") = UserCustomInt1.ToString
            V("#当前用户自定义数值2") = UserCustomInt2.ToString
            V("#当前用户自定义日期1") = SqlLiteral(Format(UserCustomDate1, "yyyy-MM-dd"))
            V("#当前用户自定义日期2") = SqlLiteral(Format(UserCustomDate2, "yyyy-MM-dd"))
            V("#当前部门自定义字符1") = SqlLiteral(DeptCustomText1)
            V("#当前部门自定义字符2") = SqlLiteral(DeptCustomText2)
            V("#当前部门自定义字符3") = SqlLiteral(DeptCustomText3)
        Else
            V("#当前用户ID") = SqlLiteral(CellText(U("UUID")))
            V("#当前用户姓名") = SqlLiteral(CellText(U("USERNAME")))
            V("#当前用户账户") = SqlLiteral(CellText(U("LOGINNAME")))
            V("#当前用户手机") = SqlLiteral(CellText(U("USERMOBILE")))
            V("#当前用户邮件") = SqlLiteral(CellText(U("USEREMAIL")))
            V("#当前用户部门") = SqlLiteral(CellText(U("DEPTNAME")))
            V("#当前用户部门ID") = SqlLiteral(CellText(U("DID")))
            V("#当前用户上级部门ID") = SqlLiteral(CellText(U("PID")))
            For I As Integer = 1 To 5
                V("#当前用户自定义字符" & I) = SqlLiteral(CellText(U("CUSTOMTEXT" & I)))
            Next
            For I As Integer = 1 To 2
                V("#当前用户自定义数值" & I) = Val(CellText(U("CUSTOMINT" & I))).ToString
                Dim D As Object = U("CUSTOMDATE" & I)
                V("#当前用户自定义日期" & I) = SqlLiteral(If(IsDate(D), Format(CDate(D), "yyyy-MM-dd"), "1911-01-01"))
            Next
            For I As Integer = 1 To 3
                V("#当前部门自定义字符" & I) = SqlLiteral(CellText(U("DEPTCUSTOMTEXT" & I)))
            Next
        End If
        ' Longer names first, so #当前日期时间 isn't taken for #当前日期 and 时间.
        For Each K As String In V.Keys.OrderByDescending(Function(N) N.Length)
            Text = Text.Replace(K, V(K))
        Next
        Return Text
    End Function

    Private Function SqlLiteral(ByVal S As String) As String
        Return "'" & (S & "").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Opens the formula editor (ChildContent) for a cell: LX the kind, which also names the column
    ''' of DV it writes, TJ the text, SM the explanation, LY and BB source trees to copy, GL the
    ''' fields offered.
    ''' </summary>
    Public Sub SetCondition(ByVal TJ As String, ByVal SM As String, ByVal LX As String, ByVal DV As DataRow, ByVal LY As C1TreeView, ByVal BB As C1TreeView, ByVal GL As IEnumerable(Of DataRow))
        Dim C As New C1Window
        Dim CP As New ChildContent
        C.Style = Application.Current.Resources("C1WindowStyle")
        CP.W = C
        CP.TJ = TJ
        CP.SM = SM
        CP.LX = LX
        CP.DV = DV
        CP.LY = LY
        CP.BB = BB
        CP.GL = GL
        C.Content = CP
        C.Header = LX
        C.ShowMaximizeButton = False
        C.ShowMinimizeButton = False
        C.IsResizable = False
        C.CenterOnScreen()
        C.ShowModal()
    End Sub
#End Region

#Region "表格（SpreadsheetGear）"
    ''' <summary>
    ''' The barcodes ReportView draws after a calculation: name (EWM_…), value and cell, 1-based
    ''' and parallel.
    ''' </summary>
    Public GmaBH As New Collection
    Public GmaVA As New Collection
    Public GmaGZ As New Collection

    ''' <summary>
    ''' Protects (True) or unprotects (False) every sheet of the workbook.
    ''' </summary>
    Public Sub ProtectExcel(ByVal Protect As Boolean, ByVal WB As IWorkbook)
        If WB Is Nothing Then Exit Sub
        For I As Integer = 0 To WB.Worksheets.Count - 1
            If Protect Then
                WB.Worksheets(I).Protect("")
            Else
                WB.Worksheets(I).Unprotect("")
            End If
        Next
    End Sub

    ''' <summary>
    ''' The merge areas around detail tables, by workbook name (TABLENAME_MA_n): True unmerges them
    ''' before rows are inserted, False merges them again over the grown area.
    ''' </summary>
    Public Sub UnMerge(ByVal Undo As Boolean, ByVal WB As IWorkbook, ByVal Areas As Collection)
        If WB Is Nothing OrElse Areas Is Nothing Then Exit Sub
        For Each N As Object In Areas
            Dim R As IRange = NamedRange(WB, N)
            If R Is Nothing Then Continue For
            If Undo Then
                R.MergeCells = False
            Else
                R.Merge()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges, in each detail field named in List, the runs of neighbouring rows that hold the same
    ''' value.
    ''' </summary>
    Public Sub MergeField(ByVal WB As IWorkbook, ByVal List As Collection)
        If WB Is Nothing OrElse List Is Nothing Then Exit Sub
        For Each N As Object In List
            Dim R As IRange = NamedRange(WB, N)
            If R Is Nothing Then Continue For
            Dim First As Integer = 0
            For I As Integer = 1 To R.RowCount
                If I = R.RowCount OrElse CellText(R.Cells(I, 0).Value) = "" OrElse CellText(R.Cells(I, 0).Value) <> CellText(R.Cells(First, 0).Value) Then
                    If I - 1 > First AndAlso CellText(R.Cells(First, 0).Value) <> "" Then
                        R.Worksheet.Range(R.Cells(First, 0).Address & ":" & R.Cells(I - 1, R.ColumnCount - 1).Address).Merge()
                    End If
                    First = I
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Undoes MergeField: unmerges the fields named in List and gives every row of a merged run its
    ''' value back.
    ''' </summary>
    Public Sub UnMergeField(ByVal WB As IWorkbook, ByVal List As Collection)
        If WB Is Nothing OrElse List Is Nothing Then Exit Sub
        For Each N As Object In List
            Dim R As IRange = NamedRange(WB, N)
            If R Is Nothing Then Continue For
            Dim Runs As New List(Of IRange)
            For I As Integer = 0 To R.RowCount - 1
                Dim M As IRange = R.Cells(I, 0).MergeArea
                If M.RowCount > 1 AndAlso M.Row = R.Row + I Then Runs.Add(M)
            Next
            For Each M As IRange In Runs
                Dim Value As Object = M.Cells(0, 0).Value
                M.MergeCells = False
                For I As Integer = 1 To M.RowCount - 1
                    M.Cells(I, 0).Value = Value
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears the constants (cells without a formula) of Rng that lie in the detail table
    ''' TableName, so rows copied into a table start empty but keep their formulas.
    ''' </summary>
    Public Sub SpecialCells(ByVal Rng As IRange, ByVal TableName As String, ByVal Mode As String, ByVal Action As String, ByVal List As Collection, ByVal WB As IWorkbook)
        If Rng Is Nothing OrElse WB Is Nothing OrElse Action <> "Clear" Then Exit Sub
        Dim T As IRange = NamedRange(WB, TableName)
        If T Is Nothing Then Exit Sub
        Dim Area As IRange = Rng.Worksheet.Range(T.Address).Intersect(Rng)
        If Area Is Nothing Then Exit Sub
        For Each C As IRange In Area
            If Not C.HasFormula Then C.ClearContents()
        Next
    End Sub

    ''' <summary>
    ''' Shows the picture FileName in row Offset of the picture field Field: its bytes from Images
    ''' (FILEID), else the file of that name in ClientBin. The shape takes the name FileName and,
    ''' except in view mode (Type "3"), the cell's lock, or locked for a fill-and-lock field (Tag
    ''' "FL"); in a workflow only the fields WFEF lists (or 全部) take it.
    ''' </summary>
    Public Sub FileImg(ByVal WB As IWorkbook, ByVal Rng As IRange, ByVal Field As String, ByVal Tag As String, ByVal FileName As String, ByVal Offset As Integer, ByVal Images As DataTable, ByVal Type As String, ByVal IsWF As Boolean, ByVal WFEF As String, ByVal IsProtect As Boolean)
        If WB Is Nothing OrElse Rng Is Nothing OrElse FileName = "" Then Exit Sub
        Dim Bytes() As Byte = Nothing
        If Images IsNot Nothing Then
            For Each R As DataRow In Images.Rows
                If CellText(R("FILEID")) = FileName AndAlso TypeOf R("IMGDATA") Is Byte() Then Bytes = R("IMGDATA") : Exit For
            Next
        End If
        Dim Local As String = Path.Combine(Directory.GetCurrentDirectory, "ClientBin", FileName)
        If Bytes Is Nothing AndAlso File.Exists(Local) Then Bytes = File.ReadAllBytes(Local)
        If Bytes Is Nothing Then Exit Sub
        Dim Cell As IRange = Rng(Field).Cells(Offset, 0)
        Dim WS As IWorksheet = Cell.Worksheet
        If IsProtect Then ProtectExcel(False, WB)
        If WS.Shapes(FileName) IsNot Nothing Then WS.Shapes(FileName).Delete()
        Dim Sh As SpreadsheetGear.Shapes.IShape = WS.Shapes.AddPicture(Bytes, WS.WindowInfo.ColumnToPoints(Cell.Column) + 1.5, WS.WindowInfo.RowToPoints(Cell.Row) + 1.5, Cell.Width - 2, Cell.Height - 2)
        Sh.Name = FileName
        If Type <> "3" AndAlso (Not IsWF OrElse InStr(WFEF, Field & ",") > 0 OrElse InStr(WFEF, "全部") > 0) Then
            Sh.Locked = Tag = "FL" OrElse Cell.Locked
        End If
        If IsProtect Then ProtectExcel(True, WB)
    End Sub

    ''' <summary>
    ''' The range a workbook name refers to; Nothing when the name is missing.
    ''' </summary>
    Private Function NamedRange(ByVal WB As IWorkbook, ByVal Name As Object) As IRange
        Dim N As IName = WB.Names(CellText(Name))
        If N Is Nothing Then Return Nothing
        Return N.RefersToRange
    End Function
#End Region

End Module
