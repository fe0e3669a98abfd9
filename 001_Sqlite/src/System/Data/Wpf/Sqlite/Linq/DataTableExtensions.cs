using System.Collections.Generic;

namespace System.Data.Wpf.Sqlite.Linq
{
    /// <summary>
    /// 数据表扩展方法
    /// </summary>
    public static class DataTableExtensions
    {
        /// <summary>
        /// 把数据表的行转换为对象列表，用作数据网格的 ItemsSource；每行按列名公开一个属性
        /// </summary>
        /// <param name="table">数据表</param>
        /// <returns>行的列表</returns>
        public static List<object> ToObjectList(this DataTable table)
        {
            // The list is typed as object on purpose: a grid then reads the properties from an
            // item (the row's own column properties) instead of from the DataRow type.
            return new List<object>(table.Rows);
        }
    }
}
