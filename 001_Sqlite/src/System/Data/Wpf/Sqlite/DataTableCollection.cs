using System.Collections;
using System.Collections.Generic;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据表集合
    /// </summary>
    public sealed class DataTableCollection : IEnumerable<DataTable>, IEnumerable
    {
        #region Member
        /// <summary>
        /// Tables in the order added; a table may also be held by another collection.
        /// </summary>
        private List<DataTable> tables = new List<DataTable>();
        #endregion

        #region Constructor
        internal DataTableCollection()
        {
        }
        #endregion

        #region Property
        /// <summary>
        /// 集合中数据表的个数
        /// </summary>
        public int Count
        {
            get
            {
                return this.tables.Count;
            }
        }
        /// <summary>
        /// 检索指定索引处的数据表
        /// </summary>
        /// <param name="index">数据表的索引</param>
        public DataTable this[int index]
        {
            get
            {
                return this.tables[index];
            }
            set
            {
                this.tables[index] = value;
            }
        }
        /// <summary>
        /// 检索指定名称的数据表
        /// </summary>
        /// <param name="tableName">数据表名称</param>
        public DataTable this[string tableName]
        {
            get
            {
                // An unknown name gives -1, and the list indexer throws, as in DataColumnCollection.
                return this.tables[this.IndexOf(tableName)];
            }
            set
            {
                this.tables[this.IndexOf(tableName)] = value;
            }
        }
        #endregion

        #region Method
        /// <summary>
        /// 将数据表添加到集合
        /// </summary>
        public void Add(DataTable table)
        {
            this.tables.Add(table);
        }
        /// <summary>
        /// 获取指定名称的数据表的索引
        /// </summary>
        /// <returns>数据表的索引，未找到时为-1</returns>
        public int IndexOf(string tableName)
        {
            // Ordinal and case-sensitive, like DataColumnCollection.IndexOf; the first match wins.
            return this.tables.FindIndex(table => table.TableName == tableName);
        }
        /// <summary>
        /// 从集合中删除指定名称的数据表
        /// </summary>
        public void Remove(string tableName)
        {
            this.tables.RemoveAt(this.IndexOf(tableName));
        }
        /// <summary>
        /// 从集合中删除指定索引处的数据表
        /// </summary>
        public void RemoveAt(int index)
        {
            this.tables.RemoveAt(index);
        }
        /// <summary>
        /// 返回数据表的枚举数
        /// </summary>
        public IEnumerator<DataTable> GetEnumerator()
        {
            return this.tables.GetEnumerator();
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.tables.GetEnumerator();
        }
        #endregion
    }
}
