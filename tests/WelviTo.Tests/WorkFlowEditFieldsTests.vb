Imports System.IO
Imports System.Data.Wpf.Sqlite
Imports WelviTo
Imports Xunit

''' <summary>
''' What ChildWorkFlow offers a step to edit (WorkFlowEntry.EditFields, its setting 2), run through
''' KBModule.CmdB on a copy of the shipped database.
''' </summary>
<Collection("KBModule")>
Public Class WorkFlowEditFieldsTests
    Private Shared Function Run(ByVal Text As String, ByVal Type As DbExecuteType) As DbCommandExecuteResult
        KBModule.ClearCmdB()
        KBModule.CmdB.CommandText = Text
        KBModule.CmdB.ExecuteType = Type
        KBModule.CmdB.Parameters.AddWithValue("@RID", "A")
        Dim R As DbCommandExecuteResult = KBModule.CmdB.Execute()
        Assert.Equal("", R.ErrMsg)
        Return R
    End Function

    <Fact>
    Public Sub EditFields_OfferEachDetailTablesRowInsertAndDelete_AsTheRowButtonsReadThem()
        Dim OldDir As String = Directory.GetCurrentDirectory()
        Dim Home As String = Path.Combine(Path.GetTempPath(), "welvito-editfields-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Home, "Data"))
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Data", "kbdb.db"), Path.Combine(Home, "Data", "1000000.db"))
        File.WriteAllText(Path.Combine(Home, "Data", "Db.txt"), "1000000.db")
        Directory.SetCurrentDirectory(Home)
        Try
            KBModule.ConnDB()
            ' A template with a main table T_1 and a detail table (TABLETYPE 2) T_2, one field each.
            Run("INSERT INTO SYS_TABLE(TID,RID,TABLENAME,TABLETYPE,SEQ) VALUES('t1',@RID,'T_1',1,10),('t2',@RID,'T_2',2,20)", DbExecuteType.NonQuery)
            Run("INSERT INTO SYS_FIELD(FID,TID,FIELDNAME,SEQ) VALUES('f1','t1','F_1',10),('f2','t2','F_2',10)", DbExecuteType.NonQuery)
            Dim T As DataTable = Run(WorkFlowEntry.EditFields, DbExecuteType.Reader).ReaderResult
            ' ReportView's insert and delete row buttons look for "<TABLENAME>I" and "<TABLENAME>D".
            Assert.Equal({"F_1", "F_2", "T_2I", "T_2D"}, From R As DataRow In T.Rows Select CStr(R(0)))
        Finally
            Directory.SetCurrentDirectory(OldDir)
            Directory.Delete(Home, True)
        End Try
    End Sub
End Class
