using System.Collections;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据表
    /// </summary>
    public sealed class DataTable : IEnumerable
    {
        #region Member
        private string tableName;
        private DataColumnCollection columns;
        private DataRowCollection rows;
        #endregion

        #region Constructor
        /// <summary>
        /// 创建数据表
        /// </summary>
        public DataTable() : this("")
        {
        }
        /// <summary>
        /// 创建指定名称的数据表
        /// </summary>
        /// <param name="tableName">数据表名称</param>
        public DataTable(string tableName)
        {
            this.tableName = tableName;
            this.columns = new DataColumnCollection(this);
            this.rows = new DataRowCollection(this);
        }
        #endregion

        #region Property
        /// <summary>
        /// 数据表名称；DataTableCollection 按此名称查找
        /// </summary>
        public string TableName
        {
            get
            {
                return this.tableName;
            }
            set
            {
                this.tableName = value;
            }
        }
        /// <summary>
        /// 数据列集合
        /// </summary>
        public DataColumnCollection Columns
        {
            get
            {
                return this.columns;
            }
        }
        /// <summary>
        /// 数据行集合
        /// </summary>
        public DataRowCollection Rows
        {
            get
            {
                return this.rows;
            }
        }
        #endregion

        #region Method
        /// <summary>
        /// 创建与该表列结构相同的新行；新行不会加入 Rows
        /// </summary>
        public DataRow NewRow()
        {
            return new DataRow(this);
        }
        /// <summary>
        /// 返回数据行的枚举数（表作为 ItemsSource 时列出其行）
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return this.rows.GetEnumerator();
        }
        #endregion
    }
}
