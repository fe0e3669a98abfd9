namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据集
    /// </summary>
    public sealed class DataSet
    {
        #region Member
        private DataTableCollection tables = new DataTableCollection();
        #endregion

        #region Property
        /// <summary>
        /// 数据表集合
        /// </summary>
        public DataTableCollection Tables
        {
            get
            {
                return this.tables;
            }
        }
        #endregion
    }
}
