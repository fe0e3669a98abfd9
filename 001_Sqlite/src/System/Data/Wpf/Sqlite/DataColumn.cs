/*
 * Holds one column's name and .NET type and raises PropertyChanged after either is set, so views
 * bound to the column can refresh.
 */
using System;
using System.ComponentModel;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据列
    /// </summary>
    public sealed class DataColumn : INotifyPropertyChanged
    {
        private string columnName;
        private Type dataType;
        #region Constructor
        /// <summary>
        /// 创建数据列
        /// </summary>
        /// <param name="columnName">数据列名称</param>
        /// <param name="dataType">数据类型</param>
        public DataColumn(string columnName, Type dataType)
        {
            this.columnName = columnName;
            this.dataType = dataType;
        }
        #endregion

        #region Property
        public string ColumnName
        {
            get
            {
                return this.columnName;
            }
            set
            {
                // The handler is copied to a local before the null check, so a subscriber removed
                // in between cannot cause a call on null. The empty property name tells listeners
                // that all properties may have changed.
                this.columnName = value;
                PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
                if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
            }
        }

        public Type DataType
        {
            get
            {
                return this.dataType;
            }
            set
            {
                // No comparison with the old value is made, so setting the same type again still
                // raises the event.
                this.dataType = value;
                PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
                if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(""));
            }
        }
        #endregion

        #region Event
        /// <summary>
        /// A property of this object has changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion
    }
}
