namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 执行类型
    /// </summary>
    public enum DbExecuteType
    {
        /// <summary>
        /// 执行语句，不返回数据（默认）
        /// </summary>
        NonQuery = 0,
        /// <summary>
        /// 读取数据：每条返回数据的语句一个数据表
        /// </summary>
        Reader,
        /// <summary>
        /// 返回第一行第一列的值
        /// </summary>
        Scalar,
        /// <summary>
        /// 在一个事务中执行命令的全部事务项
        /// </summary>
        Transaction = 3
    }
}
