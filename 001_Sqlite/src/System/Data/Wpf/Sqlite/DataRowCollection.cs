/*
 * Keeps the ordered list of rows for one owner table and raises PropertyChanged with an empty name
 * after each change. Rows are stored as given: nothing checks that a row was built for this table
 * or is not already present. Enumeration goes straight to the underlying list.
 */
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据行集合
    /// </summary>
    public sealed class DataRowCollection : IEnumerable<DataRow>, IEnumerable, INotifyPropertyChanged
    {
        #region Member
        /// <summary>
        /// owner table
        /// </summary>
        private DataTable ownerTable;
        /// <summary>
        /// Positions in this list are the row indexes used by the indexer, Insert and RemoveAt.
        /// </summary>
        private List<DataRow> rows;
        #endregion

        #region Property
        /// <summary>
        /// 所属数据表
        /// </summary>
        public DataTable OwnerTable
        {
            get
            {
                return this.ownerTable;
            }
        }

        /// <summary>
        /// Count of rows
        /// </summary>
        public int Count
        {
            get
            {
                return this.rows.Count;
            }
        }

        public DataRow this[int index]
        {
            get
            {
                return this.rows[index];
            }
            set
            {
                // Replaces the row at an existing position. An index outside 0..Count-1 throws
                // before any event is raised.
                this.rows[index] = value;
                PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
                if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(string.Empty));
            }
        }

        #endregion

        #region Constructor
        internal DataRowCollection(DataTable ownerTable)
        {
            this.ownerTable = ownerTable;
            this.rows = new List<DataRow>();
        }
        #endregion

        #region Event
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region Method
        public void Add(DataRow item)
        {
            this.rows.Add(item);
            PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
        }
        /// <summary>
        /// 在指定位置插入行到集合
        /// </summary>
        public void Insert(int TheRowIndex, DataRow TheDataRow)
        {
            // TheRowIndex may range from 0 to Count, where Count appends; any larger index throws
            // before the event.
            this.rows.Insert(TheRowIndex, TheDataRow);
            PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
        }
        /// <summary>
        /// 从集合中移除指定行
        /// </summary>
        public void Remove(DataRow item)
        {
            // Removes the first matching reference. When the row is absent, the list is unchanged,
            // yet listeners are still notified.
            bool flag = this.rows.Remove(item);
            PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
        }
        /// <summary>
        /// 从集合中移除指定索引
        /// </summary>
        public void RemoveAt(int index)
        {
            // An out-of-range index throws before the event, so listeners hear only of real
            // removals.
            this.rows.RemoveAt(index);
            PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
        }
        /// <summary>
        /// 清理集合中所有行
        /// </summary>
        public void Clear()
        {
            // The event is raised even when the list was already empty.
            this.rows.Clear();
            PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
        }
        /// <summary>
        /// 获取此 System.Data.DataRowCollection 的枚举数
        /// </summary>
        /// <returns>System.IEnumerator 用于浏览集合</returns>
        public IEnumerator<DataRow> GetEnumerator()
        {
            // The List enumerator throws InvalidOperationException if rows are added or removed
            // while it is in use.
            return this.rows.GetEnumerator();
        }

        /// <summary>
        /// 获取枚举数
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator()
        {
            // Returns the same list enumerator for non-generic callers, such as a foreach over
            // IEnumerable.
            return this.rows.GetEnumerator();
        }
        #endregion
    }
}
