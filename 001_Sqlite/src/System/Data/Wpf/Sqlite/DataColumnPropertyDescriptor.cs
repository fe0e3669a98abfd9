using System.ComponentModel;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 数据列属性描述：把数据行的一列作为属性公开
    /// </summary>
    internal sealed class DataColumnPropertyDescriptor : PropertyDescriptor
    {
        #region Member
        private DataColumn column;
        /// <summary>
        /// Position of the column, used for the row's values so duplicate names each reach their own slot.
        /// </summary>
        private int index;
        #endregion

        #region Constructor
        internal DataColumnPropertyDescriptor(DataColumn column, int index) : base(column.ColumnName, null)
        {
            this.column = column;
            this.index = index;
        }
        #endregion

        #region Property
        public override Type ComponentType
        {
            get
            {
                return typeof(DataRow);
            }
        }
        public override bool IsReadOnly
        {
            get
            {
                return false;
            }
        }
        public override Type PropertyType
        {
            get
            {
                return this.column.DataType ?? typeof(object);
            }
        }
        #endregion

        #region Method
        public override object GetValue(object component)
        {
            return ((DataRow)component)[this.index];
        }
        public override void SetValue(object component, object value)
        {
            // The row raises PropertyChanged itself, which bindings on the row follow.
            ((DataRow)component)[this.index] = value;
        }
        public override bool CanResetValue(object component)
        {
            return false;
        }
        public override void ResetValue(object component)
        {
        }
        public override bool ShouldSerializeValue(object component)
        {
            return false;
        }
        #endregion
    }
}
