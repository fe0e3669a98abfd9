/*
 * Stores one row's values in a list that is kept in step, by position, with its owner table's
 * columns, and raises PropertyChanged with an empty name after any value is set. Values can be
 * reached by position or by column name, with the name resolved through the table's column
 * collection on every access. Through ICustomTypeDescriptor the row reports one property per
 * column, so data binding treats the columns as properties; every other part of the type
 * description is delegated to TypeDescriptor.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据行
    /// </summary>
    public sealed class DataRow : IEnumerable, INotifyPropertyChanged, ICustomTypeDescriptor
    {
        /// <summary>
        /// The owner table for this row.
        /// </summary>
        private DataTable ownerTable;
        /// <summary>
        /// Slot i holds the value for the table's column i, and the list length is fixed when the
        /// row is constructed.
        /// </summary>
        private List<object> values;
        #region Property

        #region 表
        /// <summary>
        /// 获取此行的表
        /// </summary>
        public DataTable OwnerTable
        {
            get
            {
                return this.ownerTable;
            }
        }
        #endregion

        #region 索引
        /// <summary>
        /// 检索指定索引处的数据
        /// </summary>
        /// <param name="index">要检索的数据的索引</param>
        /// <returns>指定索引处的数据</returns>
        public object this[int index]
        {
            get
            {
                return this.values[index];
            }
            set
            {
                this.values[index] = value;
                PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
                if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(string.Empty));
            }
        }
        /// <summary>
        /// 通过列名设置或检索存储在该列的数据。
        /// </summary>
        /// <param name="columnName">列的名称</param>
        /// <returns>该列中存储的数据</returns>
        public object this[string columnName]
        {
            get
            {
                // An unknown name makes IndexOf return -1, so the list throws
                // ArgumentOutOfRangeException instead of returning null.
                return this.values[this.ownerTable.Columns.IndexOf(columnName)];
            }
            set
            {
                this.values[this.ownerTable.Columns.IndexOf(columnName)] = value;
                PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
                if (propertyChanged != null) propertyChanged(this, new PropertyChangedEventArgs(string.Empty));
            }
        }
        #endregion

        #endregion

        #region Constructor
        internal DataRow(DataTable ownerTable)
        {
            this.ownerTable = ownerTable;
            this.values = new List<object>();
            // Creates one null slot for each column present now. A column added to the table later
            // has no slot here, so reading it by index goes past the end and throws.
            for (int index = 0; index < ownerTable.Columns.Count; ++index)
            {
                this.values.Add(null);
            }
        }
        #endregion

        #region Event
        /// <summary>
        /// A property of this object has changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region Method
        /// <summary>
        /// 返回该行数据的枚举数
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return this.values.GetEnumerator();
        }
        #endregion

        #region ICustomTypeDescriptor
        // Exposes each column of the owner table as a property of the row, so a binding path such
        // as {Binding TID} and a grid's auto-generated columns see the columns by name. Everything
        // else is the default description of the type.
        PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties()
        {
            // A fresh array is built on every call from the current columns, with each descriptor
            // paired with its column's position.
            PropertyDescriptor[] properties = new PropertyDescriptor[this.ownerTable.Columns.Count];
            for (int index = 0; index < properties.Length; ++index)
            {
                properties[index] = new DataColumnPropertyDescriptor(this.ownerTable.Columns[index], index);
            }
            return new PropertyDescriptorCollection(properties);
        }
        PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties(Attribute[] attributes)
        {
            // The attribute filter is ignored, so every column is reported.
            return ((ICustomTypeDescriptor)this).GetProperties();
        }
        AttributeCollection ICustomTypeDescriptor.GetAttributes()
        {
            // Passing true skips this custom descriptor, so TypeDescriptor gives the default
            // answer instead of calling back into the row.
            return TypeDescriptor.GetAttributes(this, true);
        }
        string ICustomTypeDescriptor.GetClassName()
        {
            return TypeDescriptor.GetClassName(this, true);
        }
        string ICustomTypeDescriptor.GetComponentName()
        {
            return TypeDescriptor.GetComponentName(this, true);
        }
        TypeConverter ICustomTypeDescriptor.GetConverter()
        {
            return TypeDescriptor.GetConverter(this, true);
        }
        EventDescriptor ICustomTypeDescriptor.GetDefaultEvent()
        {
            return TypeDescriptor.GetDefaultEvent(this, true);
        }
        PropertyDescriptor ICustomTypeDescriptor.GetDefaultProperty()
        {
            // No default property is named.
            return null;
        }
        object ICustomTypeDescriptor.GetEditor(Type editorBaseType)
        {
            return TypeDescriptor.GetEditor(this, editorBaseType, true);
        }
        EventDescriptorCollection ICustomTypeDescriptor.GetEvents()
        {
            return TypeDescriptor.GetEvents(this, true);
        }
        EventDescriptorCollection ICustomTypeDescriptor.GetEvents(Attribute[] attributes)
        {
            return TypeDescriptor.GetEvents(this, attributes, true);
        }
        object ICustomTypeDescriptor.GetPropertyOwner(PropertyDescriptor pd)
        {
            // The row itself is the owner of every property.
            return this;
        }
        #endregion
    }
}
