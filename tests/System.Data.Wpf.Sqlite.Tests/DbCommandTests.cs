using System.ComponentModel;
using System.Data.Wpf.Sqlite;
using System.Data.Wpf.Sqlite.Linq;
using Xunit;

namespace System.Data.Wpf.Sqlite.Tests
{
    // One class: the library has one shared connection, so these tests must not run in parallel.
    public sealed class DbCommandTests : IDisposable
    {
        private readonly string folder = Directory.CreateTempSubdirectory().FullName;

        public DbCommandTests()
        {
            DbCommand.Open(Path.Combine(folder, "test.db"));
            Exec("CREATE TABLE T(ID INTEGER PRIMARY KEY, NAME TEXT, FLAG BIT, DATA BLOB, CDATE DATETIME)", DbExecuteType.NonQuery);
        }

        public void Dispose()
        {
            DbCommand.Open(":memory:");
            Directory.Delete(folder, true);
        }

        private static DbCommandExecuteResult Exec(string sql, DbExecuteType type, params (string Name, object Value)[] parameters)
        {
            DbCommand command = new DbCommand { CommandText = sql, ExecuteType = type };
            foreach ((string name, object value) in parameters) command.Parameters.AddWithValue(name, value);
            return command.Execute();
        }

        private static object[] Values(string sql)
        {
            DbCommandExecuteResult result = Exec(sql, DbExecuteType.Reader);
            Assert.Equal("", result.ErrMsg);
            return result.ReaderResult.Rows[0].Cast<object>().ToArray();
        }

        [Fact]
        public void FunctionsWithBodiesToday()
        {
            object[] v = Values("SELECT LEFTS('abcdef', 3), LEFTS('ab', 3), NEWID(), NEWID(), GETPYM('AbC-1')");
            Assert.Equal(new object[] { "abc", "ab" }, v[..2]);
            Assert.True(Guid.TryParse((string)v[2], out _));
            Assert.NotEqual(v[2], v[3]);
            Assert.Equal("abc-1", v[4]);
        }

        [Fact]
        public void FunctionsGivenBodies()
        {
            object[] v = Values(
                "SELECT GETSW(1,'2024-05-17 10:00:00'), GETSW(2,'2024-05-17'), GETSW(3,'2024-05-17'), dbo.GETSW(4,'2024-02-10'),"
                + " DATEAS(-7,'2024-03-01 08:00:00'), DATEAM(1,'2024-01-31'), DATEAY(1,'2024-02-29'),"
                + " DATEDIFFS('D','2024-01-01 23:59:00','2024-01-03 00:01:00'), CONVERTS('2024-05-17 10:11:12', 23), CONVERTS(12),"
                + " DATEADD(hh,-2,'2024-03-01'), DATEDIFF(MI,'2024-01-01 10:00:59','2024-01-01 10:06:00'), DATEPART(Q,'2024-05-17'),"
                + " DATEPART(WK,'2024-01-07'), DATEPART(W,'2024-05-17'), CONVERT(VARCHAR(10),'2024-05-17 10:11:12',120), CONVERT(DATETIME,'2024-05-17'),"
                + " GETDF(1,'2024-05-17'), GETDF(2,'2024-05-17'), GETDF(3,'2024-05-17 10:11:12'), LEN('ab  '), CHARINDEX('C','abcd'),"
                + " CHARINDEX('x','abcd'), RIGHT('abcdef',2), GETDATE()");
            Assert.Equal(new object[] {
                "2024-01-01 00:00:00", "2024-12-31 00:00:00", "2024-05-01 00:00:00", "2024-02-29 00:00:00",
                "2024-02-23 08:00:00", "2024-02-29 00:00:00", "2025-02-28 00:00:00",
                2L, "2024-05-17", "12",
                "2024-02-29 22:00:00", 6L, 2L,
                2L, 6L, "2024-05-17", "2024-05-17 00:00:00",
                "2024", "2024-05", "2024-05-17", 2L, 3L,
                0L, "ef" }, v[..^1]);
            Assert.InRange(DateTime.Parse((string)v[^1]), DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1));
        }

        [Fact]
        public void SqlServerFormsRun()
        {
            Assert.Equal("", Exec("INSERT T(ID,NAME) VALUES(1,'a');INSERT T(ID,NAME) VALUES(2,'b;c');INSERT T(ID,NAME) VALUES(3,'c')", DbExecuteType.NonQuery).ErrMsg);
            DbCommandExecuteResult top = Exec("SELECT TOP 2 NAME FROM T WHERE ID IN (SELECT TOP 1 ID FROM T ORDER BY ID DESC) OR ID < 3 ORDER BY ID", DbExecuteType.Reader);
            Assert.Equal(new object[] { "a", "b;c" }, top.ReaderResult.Rows.Select(r => r["NAME"]).ToArray());
            Assert.Equal("", Exec("IF NOT EXISTS (SELECT ID FROM T WHERE ID=@ID) INSERT INTO T(ID,NAME) VALUES(@ID,'d') ELSE UPDATE T SET NAME='e' WHERE ID=@ID", DbExecuteType.NonQuery, ("@ID", 4)).ErrMsg);
            Assert.Equal("True", Exec("IF EXISTS (SELECT ID FROM T WHERE NAME='d') SELECT 'True' ELSE SELECT 'False'", DbExecuteType.Scalar).ScalarResult);
            Assert.Equal("", Exec("SELECT *  INTO T2 FROM T WHERE 1=2", DbExecuteType.NonQuery).ErrMsg);
            Assert.Equal(0L, Exec("SELECT COUNT(*) FROM T2", DbExecuteType.Scalar).ScalarResult);
            Assert.Equal("", Exec("INSERT INTO T SELECT NAME,FLAG,DATA,CDATE FROM T WHERE ID=1", DbExecuteType.NonQuery).ErrMsg);
            Assert.Equal("a", Exec("SELECT NAME FROM T WHERE ID=5", DbExecuteType.Scalar).ScalarResult);
            string backup = Path.Combine(folder, "backup.db");
            Assert.Equal("", Exec("Backup Database @DATABASENAME to disk=@DISK", DbExecuteType.NonQuery, ("@DATABASENAME", "kbdb"), ("@DISK", backup)).ErrMsg);
            DbCommand.Open(backup);
            Assert.Equal(5L, Exec("SELECT COUNT(*) FROM T", DbExecuteType.Scalar).ScalarResult);
        }

        [Fact]
        public void RestoreDatabaseCopiesTheBackupOverTheOpenDatabase()
        {
            string backup = Path.Combine(folder, "backup.db");
            Exec("INSERT INTO T(ID,NAME) VALUES(1,'kept')", DbExecuteType.NonQuery);
            Exec("Backup Database @DATABASENAME to disk=@DISK", DbExecuteType.NonQuery, ("@DATABASENAME", "kbdb"), ("@DISK", backup));
            Exec("UPDATE T SET NAME='changed'; CREATE TABLE LATER(A)", DbExecuteType.NonQuery);
            // A missing file is an error and leaves the open database as it is.
            Assert.NotEqual("", Exec("Restore Database kbdb from disk=@DISK", DbExecuteType.NonQuery, ("@DISK", backup + "x")).ErrMsg);
            Assert.Equal("changed", Exec("SELECT NAME FROM T", DbExecuteType.Scalar).ScalarResult);
            Assert.Equal("", Exec("Restore Database @DATABASENAME from disk=@DISK", DbExecuteType.NonQuery, ("@DATABASENAME", "kbdb"), ("@DISK", backup)).ErrMsg);
            Assert.Equal("kept", Exec("SELECT NAME FROM T", DbExecuteType.Scalar).ScalarResult);
            Assert.Contains("no such table: LATER", Exec("SELECT * FROM LATER", DbExecuteType.Reader).ErrMsg);
        }

        [Fact]
        public void ColumnAndRowLookups()
        {
            Exec("INSERT INTO T(ID,NAME) VALUES(7,'x')", DbExecuteType.NonQuery);
            DataTable table = Exec("SELECT ID, NAME FROM T", DbExecuteType.Reader).ReaderResult;
            Assert.Same(table.Columns[1], table.Columns["NAME"]);
            Assert.Equal(-1, table.Columns.IndexOf("name"));
            Assert.False(table.Columns.Contains("NOSUCH"));
            Assert.Throws<ArgumentOutOfRangeException>(() => table.Columns["NOSUCH"]);
            Assert.Equal("x", table.Rows[0]["NAME"]);
            Assert.Equal(7L, table.Rows[0][0]);
            Assert.Throws<ArgumentOutOfRangeException>(() => table.Rows[0]["NOSUCH"]);
            // Rows and ToObjectList items show each column as a property (binding paths, grid columns).
            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(table.ToObjectList()[0]);
            Assert.Equal("x", properties["NAME"].GetValue(table.Rows[0]));
            Assert.Equal(typeof(long), properties["ID"].PropertyType);
        }

        [Fact]
        public void MultiStatementReaderGivesOneTablePerStatement()
        {
            DbCommandExecuteResult result = Exec(
                "INSERT INTO T VALUES(1,'a',1,x'0102','2024-05-17 10:11:12');INSERT INTO T VALUES(2,NULL,'0',NULL,'');"
                + "SELECT * FROM T ORDER BY ID; SELECT COUNT(*) AS N FROM T", DbExecuteType.Reader);
            Assert.Equal("", result.ErrMsg);
            Assert.Equal(2, result.ReaderDataSet.Count);
            DataTable t = result.ReaderDataSet[0];
            Assert.Same(t, result.ReaderResult);
            Assert.Equal(new[] { typeof(long), typeof(string), typeof(bool), typeof(byte[]), typeof(DateTime) },
                t.Columns.Cast<DataColumn>().Select(c => c.DataType));
            Assert.Equal(new object[] { 1L, "a", true, new byte[] { 1, 2 }, new DateTime(2024, 5, 17, 10, 11, 12) }, t.Rows[0].Cast<object>());
            Assert.Equal(new object[] { 2L, null, false, null, null }, t.Rows[1].Cast<object>());
            Assert.Equal(2L, result.ReaderDataSet[1].Rows[0]["N"]);
        }

        [Fact]
        public void FailingStatementGivesErrMsg()
        {
            DbCommandExecuteResult result = Exec("SELECT * FROM NOSUCH", DbExecuteType.Reader);
            Assert.Contains("no such table: NOSUCH", result.ErrMsg);
        }

        [Fact]
        public void TransactionWithFailingItemWritesNothing()
        {
            // Items queued while ExecuteType names no transaction still run as one.
            DbCommand command = new DbCommand { CommandText = "A" };
            foreach (string sql in new[] { "INSERT INTO T(ID) VALUES(1)", "INSERT INTO T(ID) VALUES(1)" })
                command.Transaction.Add(new TransactionItem { CommandText = sql });
            Assert.Contains("UNIQUE constraint failed: T.ID", command.Execute().ErrMsg);
            Assert.Equal(0L, Exec("SELECT COUNT(*) FROM T", DbExecuteType.Scalar).ScalarResult);
        }

        [Fact]
        public void StatementsShareOneConnection()
        {
            Exec("BEGIN TRANSACTION;", DbExecuteType.NonQuery);
            Exec("CREATE TEMP TABLE X(A); INSERT INTO X VALUES(5)", DbExecuteType.NonQuery);
            Assert.Equal("", Exec("COMMIT;", DbExecuteType.NonQuery).ErrMsg);
            Assert.Equal(5L, Exec("SELECT A FROM X", DbExecuteType.Scalar).ScalarResult);
        }

        [Fact]
        public void ParametersBindIgnoringCase()
        {
            Exec("INSERT INTO T(ID,NAME,CDATE) VALUES(@ID,@TITLE,@cdate)", DbExecuteType.NonQuery, ("@id", 3), ("@Title", "t'x"), ("@CDATE", null));
            object[] v = Values("SELECT ID, NAME, CDATE FROM T");
            Assert.Equal(new object[] { 3L, "t'x", null }, v);
        }

        [Fact]
        public void RealInIntegerColumnReadsAsStored()
        {
            // A decimal field is declared INTEGER(18,2); SQLite keeps 12.5 as REAL.
            Exec("CREATE TABLE D(ID VARCHAR(50), F_1 INTEGER(18,2)); INSERT INTO D VALUES('a',12.5); INSERT INTO D VALUES('b',0.5); INSERT INTO D VALUES('c',3)", DbExecuteType.NonQuery);
            DataTable table = Exec("SELECT F_1 FROM D ORDER BY ID", DbExecuteType.Reader).ReaderResult;
            Assert.Equal(new object[] { 12.5, 0.5, 3L }, table.Rows.Select(r => r[0]).ToArray());
        }

        [Fact]
        public void TrueFalseTextIntoBitColumnIsStoredAsOneZero()
        {
            Exec("INSERT INTO T(ID,FLAG,NAME) VALUES(1,@F,@N); INSERT INTO T ( ID , [FLAG] ) VALUES ( 2 , @G ); UPDATE T SET NAME=@N, FLAG = @G WHERE ID=1", DbExecuteType.NonQuery,
                ("@F", "TRUE"), ("@N", "True"), ("@G", "false"));
            object[] v = Values("SELECT COUNT(*), SUM(FLAG='0'), MIN(NAME) FROM T");
            Assert.Equal(new object[] { 2L, 2L, "True" }, v);
        }
    }
}
