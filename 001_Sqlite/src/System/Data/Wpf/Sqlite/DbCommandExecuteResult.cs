namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 命令执行结果
    /// </summary>
    public sealed class DbCommandExecuteResult
    {
        #region Member
        private string errMsg = "";
        private DataTable readerResult;
        private DataTableCollection readerDataSet;
        private object scalarResult;
        #endregion

        #region Property
        /// <summary>
        /// 错误信息：成功时为空字符串，否则为 SQLite 返回的信息
        /// </summary>
        public string ErrMsg
        {
            get
            {
                return this.errMsg;
            }
            set
            {
                this.errMsg = value;
            }
        }
        /// <summary>
        /// Reader 的结果：第一个数据表；没有返回数据的语句时为 Nothing
        /// </summary>
        public DataTable ReaderResult
        {
            get
            {
                return this.readerResult;
            }
            set
            {
                this.readerResult = value;
            }
        }
        /// <summary>
        /// Reader 的全部结果：按语句顺序，每条返回数据的语句一个数据表
        /// </summary>
        public DataTableCollection ReaderDataSet
        {
            get
            {
                return this.readerDataSet;
            }
            set
            {
                this.readerDataSet = value;
            }
        }
        /// <summary>
        /// Scalar 的结果：第一个数据表第一行第一列的值；没有行时为 Nothing
        /// </summary>
        public object ScalarResult
        {
            get
            {
                return this.scalarResult;
            }
            internal set
            {
                this.scalarResult = value;
            }
        }
        #endregion
    }
}
