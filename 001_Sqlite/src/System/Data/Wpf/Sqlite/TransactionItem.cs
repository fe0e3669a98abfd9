namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 事务项：事务中的一条命令
    /// </summary>
    public sealed class TransactionItem
    {
        #region Member
        private string commandText;
        private DbCommandType commandType;
        /// <summary>
        /// Created with the item, so callers can clear or fill it right after New.
        /// </summary>
        private DbCommandParameterCollection parameters = new DbCommandParameterCollection();
        #endregion

        #region Property
        /// <summary>
        /// 命令文本
        /// </summary>
        public string CommandText
        {
            get
            {
                return this.commandText;
            }
            set
            {
                this.commandText = value;
            }
        }
        /// <summary>
        /// 命令类型，默认为 Text
        /// </summary>
        public DbCommandType CommandType
        {
            get
            {
                return this.commandType;
            }
            set
            {
                this.commandType = value;
            }
        }
        /// <summary>
        /// 命令参数
        /// </summary>
        public DbCommandParameterCollection Parameters
        {
            get
            {
                return this.parameters;
            }
        }
        #endregion
    }
}
