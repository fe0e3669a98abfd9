using System;
using System.Data;
using System.Data.SQLite;
using System.Text;
using System.Security.Cryptography;


/// <summary>
/// UDF扩展
/// </summary>
[SQLiteFunction(Name = "GETSW", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class GETSW : SQLiteFunction
{
}
[SQLiteFunction(Name = "DATEAS", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class DATEAS : SQLiteFunction
{
}
[SQLiteFunction(Name = "DATEAM", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class DATEAM : SQLiteFunction
{
}

[SQLiteFunction(Name = "DATEAY", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class DATEAY : SQLiteFunction
{
}
[SQLiteFunction(Name = "DATEDIFFS", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class DATEDIFFS : SQLiteFunction
{ 
}
[SQLiteFunction(Name = "LEFTS", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class LEFTS : SQLiteFunction
{
    /// <summary>
    /// Arguments = -1 lets SQL pass any count, but this reads args[0] and args[1], so a call with
    /// fewer than two arguments throws IndexOutOfRangeException.
    /// </summary>
    public override object Invoke(object[] args)
    {
        string s;
        // Only cuts when both arguments are non-null and the text is longer than the limit, e.g.
        // LEFTS('abcdef', 3) gives "abc" while LEFTS('ab', 3) gives "ab". If args[0] is null the
        // else branch calls ToString on it and throws; args[1] must parse as an int.
        if (args[0] != null && args[1] != null && args[0].ToString().Length > int.Parse(args[1].ToString())) s = args[0].ToString().Substring(0, int.Parse(args[1].ToString())); else return s = args[0].ToString();
        return s;
    }
}
[SQLiteFunction(Name = "CONVERTS", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class CONVERTS : SQLiteFunction
{
}
[SQLiteFunction(Name = "GETPYM", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class GETPYM : SQLiteFunction
{
    /// <summary>
    /// Takes only the first argument; a null first argument throws before conversion starts.
    /// </summary>
    public override object Invoke(object[] args)
    {

        string s; ;              
        return GetSpellCode(s = args[0].ToString());
    }
    /// <summary>
    /// Builds the result one character at a time, so the output holds one piece per input character
    /// that GetInitial maps to a non-empty string.
    /// </summary>
    public static string GetSpellCode(string CnStr)
    {
        string s = ""; int i;
        for (i = 0; i <= CnStr.Length - 1; i++)
        {
            // Substring(i, 1) splits surrogate pairs into two separate halves, each passed on its
            // own.
            s +=GetInitial(CnStr.Substring(i, 1)); ;

        }
        return s;
    }
    private static string GetInitial(string s)
    {
        // Encoding.Default is the system ANSI code page, so the mapping depends on the machine's
        // locale settings. A one-byte result is treated as a single-byte character and returned
        // lower-cased.
        byte[] ZW = System.Text.Encoding.Default.GetBytes(s);
        long i;
        if (ZW.Length == 1)
        {
            return s.ToLower();
        }
        int j, k;
        k = ZW[0];
        j = ZW[1];
        // Joins the first two bytes into a big-endian code, e.g. bytes 0xB0, 0xA1 give 176 * 256 +
        // 161 = 45217. Any bytes after the second are ignored.
        i = k * 256 + j;
        // The ranges are checked in ascending order and each returns at once, so the first
        // matching range wins.
        if ((i >= 45217) && (i <= 45252))
        {
            return ("")
            ;
        }
        if ((i >= 45253) && (i <= 45760))
        {
            return ("")
            ;
        }
        if ((i >= 45761) && (i <= 46317))
        {
            return ("")
            ;
        }
        if ((i >= 46318) && (i <= 46825))
        {
            return ("")
            ;
        }
        if ((i >= 46826) && (i <= 47009))
        {
            return ("")
            ;
        }
        if ((i >= 47010) && (i <= 47296))
        {
            return ("")
            ;
        }
        if ((i >= 47297) && (i <= 47613))
        {
            return ("")
            ;
        }
        if ((i >= 47614) && (i <= 48118))
        {
            return ("")
            ;
        }
        if ((i >= 48119) && (i <= 49061))
        {
            return ("")
            ;
        }
        if ((i >= 49062) && (i <= 49323))
        {
            return ("")
            ;
        }
        if ((i >= 49324) && (i <= 49895))
        {
            return ("")
            ;
        }
        if ((i >= 49896) && (i <= 50370))
        {
            return ("")
            ;
        }
        if ((i >= 50371) && (i <= 50613))
        {
            return ("")
            ;
        }
        if ((i >= 50614) && (i <= 50621))
        {
            return ("")
            ;
        }
        if ((i >= 50622) && (i <= 50905))
        {
            return ("")
            ;
        }
        if ((i >= 50906) && (i <= 51386))
        {
            return ("")
            ;
        }
        if ((i >= 51387) && (i <= 51445))
        {
            return ("")
            ;
        }
        if ((i >= 51446) && (i <= 52217))
        {
            return ("")
            ;
        }
        if ((i >= 52218) && (i <= 52697))
        {
            return ("")
            ;
        }
        if ((i >= 52698) && (i <= 52979))
        {
            return ("")
            ;
        }
        if ((i >= 52980) && (i <= 53640))
        {
            return ("")
            ;
        }
        // Codes between 53641 and 53688 fall in no range and reach the final return.
        if ((i >= 53689) && (i <= 54480))
        {
            return ("")
            ;
        }
        if ((i >= 54481) && (i <= 55289))
        {
            return ("")
            ;
        }
        // Codes outside every range, including those at or above 55290, end here.
        return ("" );
    }
    /// <summary>
    /// 生成Guid
    /// </summary>
    [SQLiteFunction(Name = "NEWID", Arguments = -1, FuncType = FunctionType.Scalar)]
    public sealed class NEWID : SQLiteFunction
    {
        /// <summary>
        /// Ignores its arguments and returns a new random Guid in the 36-character hyphenated "D"
        /// form on each call.
        /// </summary>
        public override object Invoke(object[] args)
        {
            Guid s = Guid.NewGuid();
            return s.ToString();
        }
    }
}
