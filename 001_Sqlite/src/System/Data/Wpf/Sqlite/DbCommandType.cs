namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 命令类型
    /// </summary>
    public enum DbCommandType
    {
        /// <summary>
        /// SQL 文本（默认）
        /// </summary>
        Text = 0,
        /// <summary>
        /// 存储过程；SQLite 没有存储过程，命令文本按 SQL 文本执行
        /// </summary>
        StoredProcedure
    }
}
