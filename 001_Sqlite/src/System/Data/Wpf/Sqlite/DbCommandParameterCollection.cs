using System.Collections.Generic;
using System.Data.SQLite;
using System.Text.RegularExpressions;

namespace System.Data.Wpf.Sqlite
{
    /// <summary>
    /// 命令参数集合
    /// </summary>
    public sealed class DbCommandParameterCollection
    {
        #region Member
        /// <summary>
        /// Name and value pairs in the order added; names keep the caller's spelling.
        /// </summary>
        private List<KeyValuePair<string, object>> parameters = new List<KeyValuePair<string, object>>();
        /// <summary>
        /// A parameter name in SQL text: @NAME, :NAME or $NAME.
        /// </summary>
        private static readonly Regex ParameterName = new Regex(@"[@:$]\w+");
        #endregion

        #region Method
        /// <summary>
        /// 添加参数
        /// </summary>
        /// <param name="parameterName">参数名称，如 @ID</param>
        /// <param name="value">参数值，Nothing 为 NULL</param>
        public void AddWithValue(string parameterName, object value)
        {
            this.parameters.Add(new KeyValuePair<string, object>(parameterName, value));
        }
        /// <summary>
        /// 清空参数
        /// </summary>
        public void Clear()
        {
            this.parameters.Clear();
        }
        /// <summary>
        /// Binds each name found in the statement to the parameter of the same name ignoring case,
        /// under the statement's own spelling, since SQLite matches names exactly. A name with no
        /// parameter stays unbound and the statement fails with SQLite's message. maskedText is the
        /// statement with its literals blanked, so names inside quotes are not taken. A name in
        /// flags, given the text True or False (any case), is bound as 1 or 0; flags is asked for
        /// these names once, and only when a parameter holds such text.
        /// </summary>
        internal void Bind(SQLiteCommand command, string maskedText, Func<ISet<string>> flags = null)
        {
            ISet<string> flagNames = null;
            foreach (Match match in ParameterName.Matches(maskedText))
            {
                if (command.Parameters.Contains(match.Value)) continue;
                foreach (KeyValuePair<string, object> parameter in this.parameters)
                {
                    if (string.Equals(parameter.Key, match.Value, StringComparison.OrdinalIgnoreCase))
                    {
                        object value = parameter.Value ?? DBNull.Value;
                        bool yes = string.Equals(value as string, "True", StringComparison.OrdinalIgnoreCase);
                        if (flags != null && (yes || string.Equals(value as string, "False", StringComparison.OrdinalIgnoreCase)))
                        {
                            if (flagNames == null) flagNames = flags();
                            if (flagNames.Contains(match.Value)) value = yes ? 1 : 0;
                        }
                        command.Parameters.AddWithValue(match.Value, value);
                        break;
                    }
                }
            }
        }
        #endregion
    }
}
