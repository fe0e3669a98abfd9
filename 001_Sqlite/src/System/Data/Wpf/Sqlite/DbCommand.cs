using System.Collections.Generic;
using System.Data.SQLite;
using System.Text;
using System.Text.RegularExpressions;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据库命令：在程序唯一打开的 SQLite 连接上执行
    /// </summary>
    public sealed class DbCommand
    {
        #region Member
        /// <summary>
        /// The program's one connection. It stays open between commands, so a BEGIN TRANSACTION
        /// sent in one command and the COMMIT sent in a later one, or a temporary table, span calls.
        /// </summary>
        private static SQLiteConnection connection;
        private string commandText;
        private DbCommandType commandType;
        private DbExecuteType executeType;
        private DbCommandParameterCollection parameters = new DbCommandParameterCollection();
        private List<TransactionItem> transaction = new List<TransactionItem>();

        private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant | RegexOptions.Singleline;
        // SQL Server forms in the program's SQL that SQLite rejects, each with the SQLite form it
        // becomes. They run on text whose literals are blanked (Mask), so quoted text is never changed.
        private static readonly Regex Backup = new Regex(@"^\s*BACKUP\s+DATABASE\s+\S+\s+TO\s+DISK\s*=\s*", Options);
        private static readonly Regex Restore = new Regex(@"^\s*RESTORE\s+DATABASE\s+\S+\s+FROM\s+DISK\s*=\s*", Options);
        private static readonly Regex SelectInto = new Regex(@"^\s*SELECT\s+((?:(?!\bFROM\b).)*?)\s+INTO\s+(\[[^\]]*\]|[^\s(]+)\s+(?=FROM\b)", Options);
        private static readonly Regex InsertWithoutInto = new Regex(@"\bINSERT\s+(?!INTO\b|OR\b)", Options);
        private static readonly Regex OwnerPrefix = new Regex(@"\bdbo\.(?=\w+\s*\()", Options);
        private static readonly Regex LeftRight = new Regex(@"\b(LEFT|RIGHT)\s*\(", Options);
        private static readonly Regex KeywordArgument = new Regex(@"\b(DATEADD|DATEDIFF|DATEPART|CONVERT)\s*\(\s*([A-Z]+(?:\s*\([^()]*\))?)\s*,", Options);
        private static readonly Regex Top = new Regex(@"\bSELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", Options);
        private static readonly Regex IfExists = new Regex(@"^\s*IF\s+(NOT\s+)?EXISTS\s*\(", Options);
        private static readonly Regex InsertSelect = new Regex(@"^\s*INSERT\s+INTO\s+(\[[^\]]*\]|\w+)\s+(?=SELECT\b)", Options);
        private static readonly Regex CaseWord = new Regex(@"\(|\)|\b(?:CASE|END|ELSE)\b", Options);
        private static readonly Regex InsertValues = new Regex(@"^\s*INSERT\s+INTO\s+(\[[^\]]*\]|\w+)\s*\(([^()]*)\)\s*VALUES\s*\(", Options);
        private static readonly Regex UpdateSet = new Regex(@"^\s*UPDATE\s+(\[[^\]]*\]|\w+)\s+SET\s+(.*?)(?=\bWHERE\b|$)", Options);
        private static readonly Regex Assignment = new Regex(@"^\[?(\w+)\]?\s*=\s*([@:$]\w+)$", Options);
        private static readonly Regex Parameter = new Regex(@"^[@:$]\w+$", Options);
        #endregion

        #region Property
        /// <summary>
        /// 命令文本，可含多条以 ; 分隔的语句
        /// </summary>
        public string CommandText
        {
            get
            {
                return this.commandText;
            }
            set
            {
                this.commandText = value;
            }
        }
        /// <summary>
        /// 命令类型，默认为 Text
        /// </summary>
        public DbCommandType CommandType
        {
            get
            {
                return this.commandType;
            }
            set
            {
                this.commandType = value;
            }
        }
        /// <summary>
        /// 执行类型，默认为 NonQuery
        /// </summary>
        public DbExecuteType ExecuteType
        {
            get
            {
                return this.executeType;
            }
            set
            {
                this.executeType = value;
            }
        }
        /// <summary>
        /// 命令参数，名称不区分大小写
        /// </summary>
        public DbCommandParameterCollection Parameters
        {
            get
            {
                return this.parameters;
            }
        }
        /// <summary>
        /// 事务项列表
        /// </summary>
        public List<TransactionItem> Transaction
        {
            get
            {
                return this.transaction;
            }
        }
        #endregion

        #region Method
        /// <summary>
        /// 打开程序的 SQLite 数据库连接（先关闭已打开的连接），并注册 Sqlite_UDF.cs 中的函数
        /// </summary>
        /// <param name="fileName">数据库文件</param>
        public static void Open(string fileName)
        {
            if (connection != null) connection.Dispose();
            connection = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = fileName }.ConnectionString);
            connection.Open();
            foreach (Type type in typeof(DbCommand).Assembly.GetTypes())
            {
                foreach (SQLiteFunctionAttribute attribute in type.GetCustomAttributes(typeof(SQLiteFunctionAttribute), false))
                {
                    connection.BindFunction(attribute, (SQLiteFunction)Activator.CreateInstance(type));
                }
            }
        }

        /// <summary>
        /// 执行命令；出错时不抛出异常，错误信息在结果的 ErrMsg 中
        /// </summary>
        public DbCommandExecuteResult Execute()
        {
            DbCommandExecuteResult result = new DbCommandExecuteResult();
            try
            {
                if (this.executeType == DbExecuteType.Transaction || this.transaction.Count > 0)
                {
                    // Queued items run as one whatever ExecuteType says; CommandText is then only a
                    // placeholder. A savepoint also nests inside a BEGIN TRANSACTION sent earlier.
                    Run("SAVEPOINT DbCommandTransaction", null, null);
                    try
                    {
                        foreach (TransactionItem item in this.transaction)
                        {
                            Run(item.CommandText, item.Parameters, null);
                        }
                    }
                    catch
                    {
                        Run("ROLLBACK TO DbCommandTransaction", null, null);
                        Run("RELEASE DbCommandTransaction", null, null);
                        throw;
                    }
                    Run("RELEASE DbCommandTransaction", null, null);
                }
                else if (this.executeType == DbExecuteType.NonQuery)
                {
                    Run(this.commandText, this.parameters, null);
                }
                else
                {
                    DataTableCollection tables = new DataTableCollection();
                    Run(this.commandText, this.parameters, tables);
                    result.ReaderDataSet = tables;
                    result.ReaderResult = tables.Count > 0 ? tables[0] : null;
                    if (result.ReaderResult != null && result.ReaderResult.Rows.Count > 0) result.ScalarResult = result.ReaderResult.Rows[0][0];
                }
            }
            catch (Exception exception)
            {
                result.ErrMsg = exception.Message;
            }
            return result;
        }

        /// <summary>
        /// Runs each ;-separated statement of text in order; with tables given, each statement that
        /// returns columns adds one table.
        /// </summary>
        private static void Run(string text, DbCommandParameterCollection parameters, DataTableCollection tables)
        {
            if (text == null) return;
            string masked = Mask(text);
            int start = 0;
            for (int index = 0; index <= text.Length; ++index)
            {
                if (index < text.Length && masked[index] != ';') continue;
                string statement = text.Substring(start, index - start);
                if (statement.Trim().Length > 0) RunStatement(Rewrite(statement), parameters, tables);
                start = index + 1;
            }
        }

        /// <summary>
        /// Runs one statement. IF [NOT] EXISTS (query) statement [ELSE statement] is carried out
        /// here: the query is tested first, then the chosen statement runs. RESTORE DATABASE name
        /// FROM DISK=X copies the database file X over the open database with SQLite's backup API.
        /// </summary>
        private static void RunStatement(string sql, DbCommandParameterCollection parameters, DataTableCollection tables)
        {
            string masked = Mask(sql);
            Match condition = IfExists.Match(masked);
            if (condition.Success)
            {
                int open = condition.Index + condition.Length;
                int close = ScopeEnd(masked, open);
                bool exists = Convert.ToInt64(Scalar("SELECT EXISTS(" + sql.Substring(open, close - open) + ")", parameters)) != 0;
                if (condition.Groups[1].Success) exists = !exists;
                string rest = sql.Substring(close + 1);
                int otherwise = ElseIndex(Mask(rest));
                string chosen = exists ? (otherwise < 0 ? rest : rest.Substring(0, otherwise)) : (otherwise < 0 ? "" : rest.Substring(otherwise + 4));
                if (chosen.Trim().Length > 0) RunStatement(chosen, parameters, tables);
                return;
            }
            Match restore = Restore.Match(masked);
            if (restore.Success)
            {
                string file = Convert.ToString(Scalar("SELECT " + sql.Substring(restore.Index + restore.Length), parameters));
                using (SQLiteConnection source = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = file, FailIfMissing = true, ReadOnly = true }.ConnectionString))
                {
                    source.Open();
                    source.BackupDatabase(connection, "main", "main", -1, null, 0);
                }
                return;
            }
            Match insert = InsertSelect.Match(masked);
            if (insert.Success) sql = SkipIdentity(sql, insert, parameters);
            using (SQLiteCommand command = new SQLiteCommand(sql, connection))
            {
                if (parameters != null) parameters.Bind(command, Mask(sql), () => FlagParameters(sql));
                if (tables == null)
                {
                    command.ExecuteNonQuery();
                    return;
                }
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    if (reader.FieldCount > 0) tables.Add(Read(reader));
                }
            }
        }

        /// <summary>
        /// The first value the query gives, with its parameters bound.
        /// </summary>
        private static object Scalar(string query, DbCommandParameterCollection parameters)
        {
            using (SQLiteCommand command = new SQLiteCommand(query, connection))
            {
                if (parameters != null) parameters.Bind(command, Mask(query));
                return command.ExecuteScalar();
            }
        }

        /// <summary>
        /// INSERT INTO T SELECT ... without a column list leaves out T's identity column, as SQL
        /// Server does: where T has an INTEGER PRIMARY KEY and the SELECT gives one column fewer
        /// than T has, the other columns are named, so SQLite numbers the key itself.
        /// </summary>
        private static string SkipIdentity(string sql, Match insert, DbCommandParameterCollection parameters)
        {
            List<string> columns = new List<string>();
            string key = null;
            using (SQLiteCommand command = new SQLiteCommand("PRAGMA table_info(" + insert.Groups[1].Value + ")", connection))
            using (SQLiteDataReader reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    if (Convert.ToInt64(reader["pk"]) == 1 && string.Equals(reader["type"].ToString(), "INTEGER", StringComparison.OrdinalIgnoreCase)) key = reader["name"].ToString();
                    else columns.Add("[" + reader["name"] + "]");
                }
            }
            if (key == null) return sql;
            string select = sql.Substring(insert.Index + insert.Length);
            using (SQLiteCommand command = new SQLiteCommand("SELECT * FROM (" + select + ") LIMIT 0", connection))
            {
                if (parameters != null) parameters.Bind(command, Mask(command.CommandText));
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    if (reader.FieldCount != columns.Count) return sql;
                }
            }
            return sql.Substring(0, insert.Index + insert.Length).TrimEnd() + "(" + string.Join(",", columns) + ") " + select;
        }

        /// <summary>
        /// The parameters that INSERT INTO T(...) VALUES(...) or UPDATE T SET ... gives straight to
        /// a BIT column of T. SQL Server stores the text 'True'/'False' given to a BIT column as
        /// 1/0 (imports write cell text there), so these are bound as 1/0.
        /// </summary>
        private static HashSet<string> FlagParameters(string sql)
        {
            HashSet<string> names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            string masked = Mask(sql);
            List<KeyValuePair<string, string>> pairs = new List<KeyValuePair<string, string>>();
            Match insert = InsertValues.Match(masked), update = UpdateSet.Match(masked);
            if (insert.Success)
            {
                int open = insert.Index + insert.Length;
                List<string> columns = Pieces(sql, masked, insert.Groups[2].Index, insert.Groups[2].Index + insert.Groups[2].Length);
                List<string> values = Pieces(sql, masked, open, ScopeEnd(masked, open));
                for (int index = 0; index < columns.Count && columns.Count == values.Count; ++index)
                {
                    pairs.Add(new KeyValuePair<string, string>(columns[index].Trim('[', ']'), values[index]));
                }
            }
            else if (update.Success)
            {
                foreach (string piece in Pieces(sql, masked, update.Groups[2].Index, update.Groups[2].Index + update.Groups[2].Length))
                {
                    Match assignment = Assignment.Match(piece);
                    if (assignment.Success) pairs.Add(new KeyValuePair<string, string>(assignment.Groups[1].Value, assignment.Groups[2].Value));
                }
            }
            else return names;
            pairs.RemoveAll(pair => !Parameter.IsMatch(pair.Value));
            if (pairs.Count == 0) return names;
            HashSet<string> flags = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            Group table = insert.Success ? insert.Groups[1] : update.Groups[1];
            using (SQLiteCommand command = new SQLiteCommand("PRAGMA table_info(" + sql.Substring(table.Index, table.Length) + ")", connection))
            using (SQLiteDataReader reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    if (string.Equals(reader["type"].ToString(), "BIT", StringComparison.OrdinalIgnoreCase)) flags.Add(reader["name"].ToString());
                }
            }
            foreach (KeyValuePair<string, string> pair in pairs)
            {
                if (flags.Contains(pair.Key)) names.Add(pair.Value);
            }
            return names;
        }

        /// <summary>
        /// The trimmed pieces of sql between start and end, split at the commas outside
        /// parentheses and quotes.
        /// </summary>
        private static List<string> Pieces(string sql, string masked, int start, int end)
        {
            List<string> pieces = new List<string>();
            int depth = 0, from = start;
            for (int index = start; index <= end; ++index)
            {
                char c = index < end ? masked[index] : ',';
                if (c == '(') ++depth;
                else if (c == ')') --depth;
                else if (c == ',' && depth == 0)
                {
                    pieces.Add(sql.Substring(from, index - from).Trim());
                    from = index + 1;
                }
            }
            return pieces;
        }

        /// <summary>
        /// Reads the rows into a table whose column types come from the declared column types
        /// (BIT/BOOLEAN as Boolean, BLOB as Byte[], DATETIME as DateTime, ...); NULL becomes null,
        /// as an empty slot of a row holds. A REAL stored in an integer column (a decimal field is
        /// declared INTEGER(18,2)) is read as the stored Double, not cut to an integer.
        /// </summary>
        private static DataTable Read(SQLiteDataReader reader)
        {
            DataTable table = new DataTable();
            for (int index = 0; index < reader.FieldCount; ++index)
            {
                table.Columns.Add(new DataColumn(reader.GetName(index), reader.GetFieldType(index)));
            }
            while (reader.Read())
            {
                DataRow row = table.NewRow();
                for (int index = 0; index < reader.FieldCount; ++index)
                {
                    try
                    {
                        if (reader.IsDBNull(index)) continue;
                        Type type = table.Columns[index].DataType;
                        bool whole = type == typeof(long) || type == typeof(int) || type == typeof(short) || type == typeof(byte);
                        row[index] = whole && reader.GetFieldAffinity(index) == TypeAffinity.Double ? reader.GetDouble(index) : reader.GetValue(index);
                    }
                    catch (FormatException)
                    {
                        // Text that is no date in a DATETIME column: '' is read as NULL, other
                        // text as it is stored.
                        string text = reader.GetString(index);
                        row[index] = text.Length == 0 ? null : text;
                    }
                }
                table.Rows.Add(row);
            }
            return table;
        }

        /// <summary>
        /// Turns the SQL Server forms the program's SQL uses into SQLite's: Backup Database ... to
        /// disk=X into VACUUM INTO X, SELECT ... INTO T FROM into CREATE TABLE T AS SELECT ... FROM,
        /// INSERT T into INSERT INTO T, dbo.F( into F(, LEFT( and RIGHT( into the functions LEFTS
        /// and RIGHTS, the bare first argument of DATEADD, DATEDIFF, DATEPART and CONVERT into text
        /// for their functions, and SELECT TOP n into SELECT ... LIMIT n.
        /// </summary>
        private static string Rewrite(string sql)
        {
            sql = Replace(sql, Backup, "VACUUM INTO ");
            sql = Replace(sql, SelectInto, "CREATE TABLE $2 AS SELECT $1 ");
            sql = Replace(sql, InsertWithoutInto, "INSERT INTO ");
            sql = Replace(sql, OwnerPrefix, "");
            sql = Replace(sql, LeftRight, "$1S(");
            sql = Replace(sql, KeywordArgument, "$1('$2',");
            Match top;
            while ((top = Top.Match(Mask(sql))).Success)
            {
                // LIMIT goes at the end of the SELECT's own scope: the closing parenthesis of a
                // subquery, or the end of the statement.
                int end = ScopeEnd(Mask(sql), top.Index + top.Length);
                sql = sql.Substring(0, top.Index) + "SELECT " + top.Groups[1].Value
                    + sql.Substring(top.Index + top.Length, end - top.Index - top.Length).TrimEnd()
                    + " LIMIT " + top.Groups[2].Value + sql.Substring(end);
            }
            return sql;
        }

        /// <summary>
        /// Replaces each match of pattern found in the masked text; $n in replacement stands for
        /// group n taken from the original text at the same place.
        /// </summary>
        private static string Replace(string sql, Regex pattern, string replacement)
        {
            StringBuilder builder = new StringBuilder();
            int last = 0;
            foreach (Match match in pattern.Matches(Mask(sql)))
            {
                builder.Append(sql, last, match.Index - last);
                builder.Append(Regex.Replace(replacement, @"\$(\d)", reference =>
                {
                    Group group = match.Groups[int.Parse(reference.Groups[1].Value)];
                    return sql.Substring(group.Index, group.Length);
                }));
                last = match.Index + match.Length;
            }
            return builder.Append(sql, last, sql.Length - last).ToString();
        }

        /// <summary>
        /// The text with the inside of every '...', "...", `...` and [...] blanked, same length, so
        /// positions found in it hold for the original.
        /// </summary>
        private static string Mask(string sql)
        {
            char[] masked = sql.ToCharArray();
            char quote = '\0';
            for (int index = 0; index < masked.Length; ++index)
            {
                char c = masked[index];
                if (quote != '\0')
                {
                    if (c == quote) quote = '\0'; else masked[index] = ' ';
                }
                else if (c == '\'' || c == '"' || c == '`') quote = c;
                else if (c == '[') quote = ']';
            }
            return new string(masked);
        }

        /// <summary>
        /// Position of the parenthesis that closes the scope start lies in, or the text's length.
        /// </summary>
        private static int ScopeEnd(string masked, int start)
        {
            int depth = 0;
            for (int index = start; index < masked.Length; ++index)
            {
                if (masked[index] == '(') ++depth;
                else if (masked[index] == ')' && depth-- == 0) return index;
            }
            return masked.Length;
        }

        /// <summary>
        /// Position of the ELSE of an IF outside parentheses and CASE ... END, or -1.
        /// </summary>
        private static int ElseIndex(string masked)
        {
            int depth = 0, cases = 0;
            foreach (Match word in CaseWord.Matches(masked))
            {
                string value = word.Value.ToUpperInvariant();
                if (value == "(") ++depth;
                else if (value == ")") --depth;
                else if (value == "CASE") ++cases;
                else if (value == "END") --cases;
                else if (depth == 0 && cases == 0) return word.Index;
            }
            return -1;
        }
        #endregion
    }
}
