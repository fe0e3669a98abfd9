using System;
using System.Collections;
using System.Data;
using System.Collections.Generic;
using System.ComponentModel;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据列集合
    /// </summary>
   public sealed class DataColumnCollection : IEnumerable, INotifyPropertyChanged
    {
        #region Member
        /// <summary>
        /// Keeps columns in insertion order; the position here is the index rows use for their
        /// values.
        /// </summary>
        private List<DataColumn> columns;
        #endregion

        #region Property
        private DataTable ownerTable;
        /// <summary>
        /// Property: owner table
        /// </summary>
        public DataTable OwnerTable
        {
            get
            {
                return this.ownerTable;
            }
        }
        /// <summary>
        /// 集合中数据列的个数
        /// </summary>
        public int Count
        {
            get
            {
                return this.columns.Count;
            }
        }
        /// <summary>
        /// 检索指定索引处的列
        /// </summary>
        /// <param name="index">要检索的列的索引</param>
        /// <returns>指定索引处的 DataColumn</returns>
        public DataColumn this[int index]
        {
            get
            {
                return this.columns[index];
            }
            set
            {
                this.columns[index] = value;
                PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
                if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(string.Empty));
            }
        }
        /// <summary>
        /// Indexer to retrieve column with requested name.
        /// </summary>
        /// <param name="columnName">Name of the column to retrieve</param>
        /// <returns>Column with requested name.</returns>
        public DataColumn this[string columnName]
        {
            get
            {
                // IndexOf returns -1 for an unknown name, so this indexer throws
                // ArgumentOutOfRangeException rather than returning null.
                return this.columns[this.IndexOf(columnName)];
            }
            set
            {
                // An unknown name throws before any notice is raised; a known name replaces the
                // column at that position.
                this.columns[this.IndexOf(columnName)] = value;
                PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
                if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(string.Empty));
            }
        }   

        #endregion

        #region Constructor
        internal DataColumnCollection(DataTable ownerTable)
        {
            this.ownerTable = ownerTable;
            this.columns = new List<DataColumn>();
        }
        #endregion

        /// <summary>
        /// 获取指定名称的列的索引
        /// </summary>
        /// <returns>
        /// 列的索引，未找到时为-1
        /// </returns>
        /// <param name="columnName">column name</param>
        public int IndexOf(string columnName)
        {
            // Scans the whole list without stopping, so with duplicate names the last match's
            // index is returned. The comparison uses ==, so it is ordinal and case-sensitive.
            int _index = -1;
            using(List<DataColumn>.Enumerator enumerator = this.columns.GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    DataColumn current = enumerator.Current;
                    if (current.ColumnName == columnName)
                    {
                        // List.IndexOf uses reference equality here and returns the first position
                        // of this same object, which differs from the scan position only if one
                        // column instance was added twice.
                        _index = this.columns.IndexOf(current);
                    }
                }
            }
            return _index;
        }

        /// <summary>
        /// Determines whether the System.Data.DataColumnCollection contains the specified column.
        /// </summary>
        /// <returns>
        /// true if the column is one of the System.Data.DataColumnCollection; otherwise, false.
        /// </returns>
        /// <param name="columnName">The case-sensitive name to search for.</param>
        public bool Contains(string columnName)
        {
            int num = IndexOf(columnName);
            return num >= 0;
        }

        /// <summary>
        /// 将指定的列添加到集合中
        /// </summary>
        /// <param name="item">要添加的列[DataColumn]</param>
        public void Add(DataColumn item)
        {
            // Duplicate names and null entries are accepted; rows created before this call keep
            // their shorter value lists.
            this.columns.Add(item);
            PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
        }
        
        /// <summary>
        /// 从collection中删除指定的列
        /// </summary>
        /// <param name="columnName">The column to remove</param>
        public void Remove(string columnName)
        {
            // An unknown name gives -1, and RemoveAt(-1) throws ArgumentOutOfRangeException.
            // Removing a column leaves each row's values unchanged, so later positions shift
            // against existing rows.
            int index = IndexOf(columnName);
            this.columns.RemoveAt(index);
            PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
        }

        /// <summary>
        /// 清空collection 数据列
        /// </summary>
        public void Clear()
        {
            this.columns.Clear();
            PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
        }
        /// <summary>
        /// 返回该集合中的列的枚举数
        /// </summary>
        /// <returns>An enumerator that iterates through the collection</returns>
        public IEnumerator GetEnumerator()
        {
            return this.columns.GetEnumerator();
        }

        #region Event
        /// <summary>
        /// A property of this object has changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion
    }
}
