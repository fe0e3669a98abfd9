Imports System.Data.Wpf.Sqlite

''' <summary>
''' One entry of a stored workflow text (SYS_WORKFLOW.FW): entries are separated by "|" and their
''' parts by "▲". A node entry holds "Type=Node"; its part 1 is "ID=&lt;node id&gt;", part 2
''' "&lt;key&gt;=&lt;name&gt;" and part 8 the node's "△"-separated settings, as ReportView and Home
''' read them. A link entry's part 1 is "Src=&lt;node id&gt;", part 2 "Dst=&lt;node id&gt;" and
''' part 3 its condition. ChildWorkFlow keeps a node's place in parts "Left=", "Top=", "Width=" and
''' "Height=" after part 8. Every other part keeps its text.
''' </summary>
Public Class WorkFlowEntry
    Public Parts As List(Of String)

    ''' <summary>
    ''' A node's settings in part 8, by the index the flow code reads them at, with the value a new
    ''' node takes: 0 its kind (起始 the start step, 传递 hands off to another template's flow),
    ''' 1 a hand-off task's name prefix, 2 the fields the step may edit (全部 for all; for 传递 the
    ''' RID of the template handed to), 6 the fields a task shows, 7 to 9 undo, send back and redo,
    ''' 10 the handler kind, 12 its users, departments, groups, field or code, 13 the mode (抢先,
    ''' 并列, 会签), 14 指定's flag, 15 mail, 16 the days a task is valid, 17 SMS, 18 the 钉钉 flag.
    ''' </summary>
    Public Shared ReadOnly Settings As String() = {"NT=普通", "NNF=", "EF=", "S3=", "S4=", "S5=", "DP=", "ISUNDO=False", "ISBACK=False",
        "ISREDO=False", "HT=人员", "S11=", "HV=", "EM=抢先", "ISTJ=False", "ISMAIL=False", "VD=0", "ISSMS=False", "ISJK=False"}

    ''' <summary>
    ''' What setting 2 of a step of template @RID may hold, as ChildWorkFlow lists it: each field by
    ''' FIELDNAME and, after each detail table's (TABLETYPE 2) fields, the right to insert its rows
    ''' (&lt;TABLENAME&gt;I) and to delete them (&lt;TABLENAME&gt;D), as ReportView's row buttons read them.
    ''' </summary>
    Public Const EditFields As String = "SELECT FIELDNAME,TABLEALIAS || '.' || FIELDALIAS,TABLETYPE,TABLESEQ,SEQ FROM SYS_VIEW_TABLEFIELD WHERE RID=@RID UNION ALL " &
        "SELECT TABLENAME || K,TABLEALIAS || '.' || N,TABLETYPE,SEQ,1000000000 + (K='D') FROM SYS_TABLE,(SELECT 'I' AS K,'插入行' AS N UNION ALL SELECT 'D','删除行') WHERE RID=@RID AND TABLETYPE=2 ORDER BY 3,4,5"

    ''' <summary>
    ''' A node entry with the settings a new node takes.
    ''' </summary>
    Public Shared Function NewNode(ByVal ID As String, ByVal Name As String) As WorkFlowEntry
        Return New WorkFlowEntry("Type=Node▲ID=" & ID & "▲Name=" & Name & "▲▲▲▲▲▲" & Join(Settings, "△"))
    End Function

    ''' <summary>
    ''' The start node of FW: the first node whose own kind (setting 0) is 起始; Nothing when none.
    ''' </summary>
    Public Shared Function StartNode(ByVal FW As String) As WorkFlowEntry
        Return Parse(FW).FirstOrDefault(Function(E) E.IsNode AndAlso E.GetSetting(0) = "起始")
    End Function

    ''' <summary>
    ''' The SYS_WORKFLOW version of template RID's workflow text FW, which new records run on and a
    ''' 传递 step hands off to (the newest row): FW becomes a new version (WFID) when it differs
    ''' (MD5) from the newest; an empty FW takes the newest version's text and WFID. Returns the
    ''' error text, "" when none.
    ''' </summary>
    Public Shared Function Version(ByVal RID As String, ByRef FW As String, ByRef WFID As String) As String
        ClearCmdB()
        CmdB.CommandType = DbCommandType.Text
        CmdB.ExecuteType = DbExecuteType.Reader
        CmdB.CommandText = "SELECT WFID,MD5,FW FROM SYS_WORKFLOW WHERE RID=@RID ORDER BY ID DESC LIMIT 1"
        CmdB.Parameters.AddWithValue("@RID", RID)
        Dim R As DbCommandExecuteResult = CmdB.Execute()
        If R.ErrMsg <> "" Then Return R.ErrMsg
        Dim Row As DataRow = If(R.ReaderResult.Rows.Count > 0, R.ReaderResult.Rows(0), Nothing)
        Dim M As String
        Using H As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            M = BitConverter.ToString(H.ComputeHash(System.Text.Encoding.UTF8.GetBytes(FW))).Replace("-", "")
        End Using
        If Row IsNot Nothing AndAlso (FW = "" OrElse Row("MD5").ToString = M) Then
            WFID = Row("WFID").ToString : FW = Row("FW").ToString
        ElseIf FW <> "" Then
            WFID = Guid.NewGuid.ToString
            ClearCmdB()
            CmdB.CommandText = "INSERT INTO SYS_WORKFLOW(WFID,RID,MD5,FW) VALUES(@WFID,@RID,@MD5,@FW)"
            CmdB.CommandType = DbCommandType.Text
            CmdB.ExecuteType = DbExecuteType.NonQuery
            CmdB.Parameters.AddWithValue("@WFID", WFID)
            CmdB.Parameters.AddWithValue("@RID", RID)
            CmdB.Parameters.AddWithValue("@MD5", M)
            CmdB.Parameters.AddWithValue("@FW", FW)
            Return CmdB.Execute().ErrMsg
        End If
        Return ""
    End Function

    Public Sub New(ByVal Text As String)
        Parts = Split(Text, "▲").ToList()
    End Sub

    ''' <summary>
    ''' The entries of FW in their order; an empty text has none.
    ''' </summary>
    Public Shared Function Parse(ByVal FW As String) As List(Of WorkFlowEntry)
        If String.IsNullOrEmpty(FW) Then Return New List(Of WorkFlowEntry)
        Return Split(FW, "|").Select(Function(Text) New WorkFlowEntry(Text)).ToList()
    End Function

    ''' <summary>
    ''' The workflow text of Entries, in their order.
    ''' </summary>
    Public Shared Function Compose(ByVal Entries As IEnumerable(Of WorkFlowEntry)) As String
        Return Join(Entries.Select(Function(Entry) Entry.ToString()).ToArray(), "|")
    End Function

    Public Overrides Function ToString() As String
        Return Join(Parts.ToArray(), "▲")
    End Function

    Public ReadOnly Property IsNode As Boolean
        Get
            Return ToString().Contains("Type=Node")
        End Get
    End Property

    Public ReadOnly Property IsLink As Boolean
        Get
            Return Not IsNode AndAlso Parts.Count > 2 AndAlso Parts(1).StartsWith("Src=") AndAlso Parts(2).StartsWith("Dst=")
        End Get
    End Property

    ''' <summary>
    ''' The text after the first "=" of part Index; "" when the part is missing.
    ''' </summary>
    Public Function GetValue(ByVal Index As Integer) As String
        If Index >= Parts.Count Then Return ""
        Return Mid(Parts(Index), InStr(Parts(Index), "=") + 1)
    End Function

    ''' <summary>
    ''' Replaces the text after the first "=" of part Index, keeping its key.
    ''' </summary>
    Public Sub SetValue(ByVal Index As Integer, ByVal Value As String)
        Parts(Index) = Left(Parts(Index), InStr(Parts(Index), "=")) & Value
    End Sub

    ''' <summary>
    ''' A link's condition: part 3 as it stands, "" when there is none.
    ''' </summary>
    Public Property Condition As String
        Get
            Return If(Parts.Count > 3, Parts(3), "")
        End Get
        Set(ByVal Value As String)
            While Parts.Count < 4
                Parts.Add("")
            End While
            Parts(3) = Value
        End Set
    End Property

    ''' <summary>
    ''' The number in the part "Key=n" (outside parts 0 to 2 and 8); Nothing when there is none.
    ''' </summary>
    Public Function GetNumber(ByVal Key As String) As Double?
        Dim I As Integer = IndexOf(Key)
        Dim N As Double
        If I < 0 OrElse Not Double.TryParse(GetValue(I), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, N) Then Return Nothing
        Return N
    End Function

    ''' <summary>
    ''' Writes "Key=n" (n rounded): in place, or after the settings of part 8.
    ''' </summary>
    Public Sub SetNumber(ByVal Key As String, ByVal Value As Double)
        Dim I As Integer = IndexOf(Key)
        If I < 0 Then
            While Parts.Count < 9
                Parts.Add("")
            End While
            Parts.Add(Key & "=")
            I = Parts.Count - 1
        End If
        SetValue(I, CLng(Math.Round(Value)).ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' The text after the first "=" of setting Index in part 8; "" when it is missing.
    ''' </summary>
    Public Function GetSetting(ByVal Index As Integer) As String
        Dim S() As String = Split(If(Parts.Count > 8, Parts(8), ""), "△")
        If Index >= S.Length Then Return ""
        Return Mid(S(Index), InStr(S(Index), "=") + 1)
    End Function

    ''' <summary>
    ''' Writes setting Index of part 8, keeping its key; missing settings before it take their key
    ''' and a new node's value.
    ''' </summary>
    Public Sub SetSetting(ByVal Index As Integer, ByVal Value As String)
        While Parts.Count < 9
            Parts.Add("")
        End While
        Dim S As List(Of String) = Split(Parts(8), "△").ToList()
        While S.Count <= Index
            S.Add(Settings(S.Count))
        End While
        If InStr(S(Index), "=") = 0 Then S(Index) = Settings(Index)
        S(Index) = Left(S(Index), InStr(S(Index), "=")) & Value
        Parts(8) = Join(S.ToArray(), "△")
    End Sub

    Private Function IndexOf(ByVal Key As String) As Integer
        For I As Integer = 3 To Parts.Count - 1
            If I <> 8 AndAlso Parts(I).StartsWith(Key & "=") Then Return I
        Next
        Return -1
    End Function
End Class
