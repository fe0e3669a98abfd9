/*
 * Defines scalar SQL functions that System.Data.SQLite registers from their SQLiteFunction
 * attributes, each accepting any number of arguments and returning text or integers in the manner
 * of SQL Server's date, string and CONVERT functions. Most date functions are thin wrappers: they
 * fix a date-part name or take it from the first argument, then hand off to SqlDate. SqlDate
 * parses the input, maps the part name through Unit and writes dates back as yyyy-MM-dd HH:mm:ss
 * text. Integers come back as long. GETPYM maps each character to at most one letter through
 * ranges of encoded byte values.
 */
using System;
using System.Data;
using System.Data.SQLite;
using System.Text;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Security.Cryptography;


/// <summary>
/// UDF扩展
/// </summary>
[SQLiteFunction(Name = "GETSW", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class GETSW : SQLiteFunction
{
    /// <summary>
    /// GETSW(n, 日期)：1 年初，2 年末，3 月初，4 月末
    /// </summary>
    public override object Invoke(object[] args)
    {
        // A NULL date gives NULL before anything is parsed, so the code in args[0] is not read in
        // that case.
        if (SqlDate.IsNull(args[1])) return null;
        DateTime date = SqlDate.Parse(args[1]);
        // Codes 1 to 3 select year start, year end and month start, and any other value, not only
        // 4, falls to the month-end branch. Each branch builds a new DateTime from its parts, so
        // the time of day is dropped and the result text ends in 00:00:00.
        switch (Convert.ToInt32(args[0], CultureInfo.InvariantCulture))
        {
            case 1: date = new DateTime(date.Year, 1, 1); break;
            case 2: date = new DateTime(date.Year, 12, 31); break;
            case 3: date = new DateTime(date.Year, date.Month, 1); break;
            // Month end is the first of the next month minus one day, which works for 28-, 29-,
            // 30- and 31-day months alike. For example, the 10th of February in a leap year
            // becomes the 1st of February, then the 1st of March, then the 29th of February.
            default: date = new DateTime(date.Year, date.Month, 1).AddMonths(1).AddDays(-1); break;
        }
        return date.ToString(SqlDate.Format, CultureInfo.InvariantCulture);
    }
}
[SQLiteFunction(Name = "DATEAS", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class DATEAS : SQLiteFunction
{
    /// <summary>
    /// DATEAS(n, 日期)：日期加 n 天，即 DateAdd(d, n, 日期)
    /// </summary>
    public override object Invoke(object[] args)
    {
        // Same as DATEADD('d', n, date). The (n, date) order already matches SqlDate.Add after the
        // fixed part name.
        return SqlDate.Add("d", args[0], args[1]);
    }
}
[SQLiteFunction(Name = "DATEAM", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class DATEAM : SQLiteFunction
{
    /// <summary>
    /// DATEAM(n, 日期)：日期加 n 月，即 DateAdd(m, n, 日期)
    /// </summary>
    public override object Invoke(object[] args)
    {
        // Month steps go through DateTime.AddMonths, which clamps the day, so the 31st plus one
        // month lands on the last day of a 30-day month.
        return SqlDate.Add("m", args[0], args[1]);
    }
}

[SQLiteFunction(Name = "DATEAY", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class DATEAY : SQLiteFunction
{
    /// <summary>
    /// DATEAY(n, 日期)：日期加 n 年，即 DateAdd(yy, n, 日期)
    /// </summary>
    public override object Invoke(object[] args)
    {
        // Year steps clamp the same way, so the 29th of February plus one year becomes the 28th of
        // February.
        return SqlDate.Add("yy", args[0], args[1]);
    }
}
[SQLiteFunction(Name = "DATEDIFFS", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class DATEDIFFS : SQLiteFunction
{ 
    /// <summary>
    /// DATEDIFFS('D', 开始, 结束)：两日期之间的间隔，即 Datediff(d, 开始, 结束)
    /// </summary>
    public override object Invoke(object[] args)
    {
        // Gives the same result as DATEDIFF. The part is read from the first argument rather than
        // fixed, so 'M' or 'YY' work as well as 'D'.
        return SqlDate.Diff(args[0], args[1], args[2]);
    }
}
[SQLiteFunction(Name = "LEFTS", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class LEFTS : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        string s;
        // When both arguments are present and the text is longer than n, the first n characters
        // are kept; otherwise the whole text comes back. For example, LEFTS('abcdef', 3) gives
        // 'abc' and LEFTS('ab', 3) gives 'ab'. n is read by parsing its text form, so it must be
        // an integer or integer text.
        if (args[0] != null && args[1] != null && args[0].ToString().Length > int.Parse(args[1].ToString())) s = args[0].ToString().Substring(0, int.Parse(args[1].ToString())); else return s = args[0].ToString();
        return s;
    }
}
[SQLiteFunction(Name = "CONVERTS", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class CONVERTS : SQLiteFunction
{
    /// <summary>
    /// CONVERTS(值[, 样式])：转为文本，即 Convert(Varchar(100), 值[, 样式])
    /// </summary>
    public override object Invoke(object[] args)
    {
        // Passes the bare type VARCHAR with no length, so ConvertTo finds no length and never cuts
        // the text. The optional style only matters when the value reads as a date.
        return SqlDate.ConvertTo("VARCHAR", args[0], args.Length > 1 ? args[1] : null);
    }
}
[SQLiteFunction(Name = "GETPYM", Arguments = -1, FuncType = FunctionType.Scalar)]
public sealed class GETPYM : SQLiteFunction
{
    public override object Invoke(object[] args)
    {

        string s; ;              
        // Each character of the argument's text becomes at most one letter, and the letters are
        // joined in their original order.
        return GetSpellCode(s = args[0].ToString());
    }
    public static string GetSpellCode(string CnStr)
    {
        string s = ""; int i;
        // Walks the string one UTF-16 char at a time and looks each up on its own.
        for (i = 0; i <= CnStr.Length - 1; i++)
        {
            s +=GetInitial(CnStr.Substring(i, 1)); ;

        }
        return s;
    }
    private static string GetInitial(string s)
    {
        // The character is encoded with Encoding.Default. A one-byte result is returned
        // lower-cased as it is; for longer results only the first two bytes are read.
        byte[] ZW = System.Text.Encoding.Default.GetBytes(s);
        long i;
        if (ZW.Length == 1)
        {
            return s.ToLower();
        }
        int j, k;
        k = ZW[0];
        j = ZW[1];
        // The first two bytes form one number, high byte first, which is checked against ascending
        // ranges that each give one letter. For example, bytes 177 and 10 give 177*256+10 = 45322,
        // which lies inside 45253 to 45760, so the result is 'b'.
        i = k * 256 + j;
        if ((i >= 45217) && (i <= 45252))
        {
            return ("a")
            ;
        }
        if ((i >= 45253) && (i <= 45760))
        {
            return ("b")
            ;
        }
        if ((i >= 45761) && (i <= 46317))
        {
            return ("c")
            ;
        }
        if ((i >= 46318) && (i <= 46825))
        {
            return ("d")
            ;
        }
        if ((i >= 46826) && (i <= 47009))
        {
            return ("e")
            ;
        }
        if ((i >= 47010) && (i <= 47296))
        {
            return ("f")
            ;
        }
        if ((i >= 47297) && (i <= 47613))
        {
            return ("g")
            ;
        }
        if ((i >= 47614) && (i <= 48118))
        {
            return ("h")
            ;
        }
        if ((i >= 48119) && (i <= 49061))
        {
            return ("j")
            ;
        }
        if ((i >= 49062) && (i <= 49323))
        {
            return ("k")
            ;
        }
        if ((i >= 49324) && (i <= 49895))
        {
            return ("l")
            ;
        }
        if ((i >= 49896) && (i <= 50370))
        {
            return ("m")
            ;
        }
        if ((i >= 50371) && (i <= 50613))
        {
            return ("n")
            ;
        }
        if ((i >= 50614) && (i <= 50621))
        {
            return ("o")
            ;
        }
        if ((i >= 50622) && (i <= 50905))
        {
            return ("p")
            ;
        }
        if ((i >= 50906) && (i <= 51386))
        {
            return ("q")
            ;
        }
        if ((i >= 51387) && (i <= 51445))
        {
            return ("r")
            ;
        }
        if ((i >= 51446) && (i <= 52217))
        {
            return ("s")
            ;
        }
        if ((i >= 52218) && (i <= 52697))
        {
            return ("t")
            ;
        }
        if ((i >= 52698) && (i <= 52979))
        {
            return ("w")
            ;
        }
        if ((i >= 52980) && (i <= 53640))
        {
            return ("x")
            ;
        }
        if ((i >= 53689) && (i <= 54480))
        {
            return ("y")
            ;
        }
        if ((i >= 54481) && (i <= 55289))
        {
            return ("z")
            ;
        }
        // Reached for any two-byte value outside every range above, so that character adds nothing
        // to the joined result.
        return ("" );
    }
    /// <summary>
    /// 生成Guid
    /// </summary>
    [SQLiteFunction(Name = "NEWID", Arguments = -1, FuncType = FunctionType.Scalar)]
    public sealed class NEWID : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            // Guid.ToString() with no format gives the 36-character hyphenated form. The arguments
            // are ignored, so each call returns a new value.
            Guid s = Guid.NewGuid();
            return s.ToString();
        }
    }
}
/// <summary>
/// 当前日期时间
/// </summary>
[SQLiteFunction(Name = "GETDATE", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class GETDATE : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        // Uses local clock time. The format has no fractional seconds, so two calls within the
        // same second return the same text.
        return DateTime.Now.ToString(SqlDate.Format, CultureInfo.InvariantCulture);
    }
}
/// <summary>
/// DATEADD('日期部分', n, 日期)
/// </summary>
[SQLiteFunction(Name = "DATEADD", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class DATEADD : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        // The part name comes first, as in SQL Server, and Unit throws on an unknown name.
        return SqlDate.Add(args[0], args[1], args[2]);
    }
}
/// <summary>
/// DATEDIFF('日期部分', 开始, 结束)
/// </summary>
[SQLiteFunction(Name = "DATEDIFF", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class DATEDIFF : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        return SqlDate.Diff(args[0], args[1], args[2]);
    }
}
/// <summary>
/// DATEPART('日期部分', 日期)
/// </summary>
[SQLiteFunction(Name = "DATEPART", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class DATEPART : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        return SqlDate.Part(args[0], args[1]);
    }
}
/// <summary>
/// CONVERT('类型', 值[, 样式])
/// </summary>
[SQLiteFunction(Name = "CONVERT", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class CONVERT : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        // The style is optional: a two-argument call passes null, which ConvertTo treats as no
        // style.
        return SqlDate.ConvertTo(args[0], args[1], args.Length > 2 ? args[2] : null);
    }
}
/// <summary>
/// GETDF(n, 日期)：1 年份 yyyy，2 年月 yyyy-MM，3 日期 yyyy-MM-dd
/// </summary>
[SQLiteFunction(Name = "GETDF", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class GETDF : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        if (SqlDate.IsNull(args[1])) return null;
        // n is a 1-based index into the three formats, so n = 2 picks index 1, yyyy-MM. A value
        // outside 1 to 3 indexes past the array and throws.
        string format = new[] { "yyyy", "yyyy-MM", "yyyy-MM-dd" }[Convert.ToInt32(args[0], CultureInfo.InvariantCulture) - 1];
        return SqlDate.Parse(args[1]).ToString(format, CultureInfo.InvariantCulture);
    }
}
/// <summary>
/// LEN(文本)：不计末尾空格的字符数
/// </summary>
[SQLiteFunction(Name = "LEN", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class LEN : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        if (SqlDate.IsNull(args[0])) return null;
        // Only trailing spaces are trimmed, while leading spaces and tabs still count: 'ab  '
        // gives 2 and '  ab' gives 4.
        return (long)Convert.ToString(args[0], CultureInfo.InvariantCulture).TrimEnd(' ').Length;
    }
}
/// <summary>
/// CHARINDEX(查找文本, 文本[, 开始位置])：从 1 起的位置，未找到为 0，不区分大小写
/// </summary>
[SQLiteFunction(Name = "CHARINDEX", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class CHARINDEX : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        if (SqlDate.IsNull(args[0]) || SqlDate.IsNull(args[1])) return null;
        string text = Convert.ToString(args[1], CultureInfo.InvariantCulture);
        // The start position from SQL is 1-based. It is shifted to 0-based and clamped to
        // 0..text.Length, so a start of 0, a negative start or one past the end never makes
        // IndexOf throw. For example, CHARINDEX('b', 'abcb', 3) starts at index 2, finds 'b' at
        // index 3 and returns 4.
        int start = args.Length > 2 ? Math.Min(Math.Max(Convert.ToInt32(args[2], CultureInfo.InvariantCulture) - 1, 0), text.Length) : 0;
        // IndexOf returns -1 when nothing is found, so adding 1 gives 0. An empty search string
        // matches at the start index, giving start + 1.
        return (long)text.IndexOf(Convert.ToString(args[0], CultureInfo.InvariantCulture), start, StringComparison.OrdinalIgnoreCase) + 1;
    }
}
/// <summary>
/// RIGHTS(文本, n)：右边 n 个字符，即 RIGHT(文本, n)
/// </summary>
[SQLiteFunction(Name = "RIGHTS", Arguments = -1, FuncType = FunctionType.Scalar)]
internal sealed class RIGHTS : SQLiteFunction
{
    public override object Invoke(object[] args)
    {
        if (SqlDate.IsNull(args[0])) return null;
        string text = Convert.ToString(args[0], CultureInfo.InvariantCulture);
        int length = Convert.ToInt32(args[1], CultureInfo.InvariantCulture);
        // Keeps the last n characters when the text is longer than n: RIGHTS('abcdef', 2) takes
        // Substring(4), which is 'ef'. Text that is shorter than or equal to n comes back whole.
        return text.Length > length ? text.Substring(text.Length - length) : text;
    }
}
/// <summary>
/// 日期函数的公共部分：日期部分按 SQL Server 的名称（yy、q、m、dy、d、wk、dw、hh、mi、ss、ms 及全称），
/// 日期按 yyyy-MM-dd HH:mm:ss 文本返回，与库中日期的存储格式相同
/// </summary>
internal static class SqlDate
{
    /// <summary>
    /// This format is used both for the text this class writes and for the stored text it parses
    /// back. Fractional seconds are never written.
    /// </summary>
    internal const string Format = "yyyy-MM-dd HH:mm:ss";

    internal static bool IsNull(object value)
    {
        // Both forms are tested because a SQL NULL may arrive either as null or as DBNull.Value.
        return value == null || value is DBNull;
    }
    internal static DateTime Parse(object value)
    {
        // A DateTime argument is used directly. Anything else goes through its invariant text and
        // DateTime.Parse, which throws on text that is not a date.
        return value is DateTime ? (DateTime)value : DateTime.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
    }
    /// <summary>
    /// The one short name of a date part. An unknown name throws, and System.Data.SQLite then
    /// gives NULL for the call.
    /// </summary>
    private static string Unit(object part)
    {
        // Matching ignores case through ToUpperInvariant, and several SQL Server spellings share
        // one short name. This includes the single letters Y for day of year, W for weekday and N
        // for minute.
        switch (Convert.ToString(part, CultureInfo.InvariantCulture).ToUpperInvariant())
        {
            case "YY": case "YYYY": case "YEAR": return "yy";
            case "Q": case "QQ": case "QUARTER": return "q";
            case "M": case "MM": case "MONTH": return "m";
            case "Y": case "DY": case "DAYOFYEAR": return "dy";
            case "D": case "DD": case "DAY": return "d";
            case "WK": case "WW": case "WEEK": return "wk";
            case "W": case "DW": case "WEEKDAY": return "dw";
            case "HH": case "HOUR": return "hh";
            case "MI": case "N": case "MINUTE": return "mi";
            case "SS": case "S": case "SECOND": return "ss";
            case "MS": case "MILLISECOND": return "ms";
            default: throw new ArgumentException("invalid date part: " + part);
        }
    }
    internal static object Add(object part, object number, object date)
    {
        if (IsNull(number) || IsNull(date)) return null;
        DateTime value = Parse(date);
        // A fractional number goes through Convert.ToInt32, which rounds to the nearest integer
        // rather than truncating.
        int n = Convert.ToInt32(number, CultureInfo.InvariantCulture);
        switch (Unit(part))
        {
            case "yy": value = value.AddYears(n); break;
            // A quarter is three months, so it clamps the day in the same way as month steps.
            case "q": value = value.AddMonths(3 * n); break;
            case "m": value = value.AddMonths(n); break;
            case "wk": value = value.AddDays(7 * n); break;
            case "hh": value = value.AddHours(n); break;
            case "mi": value = value.AddMinutes(n); break;
            case "ss": value = value.AddSeconds(n); break;
            // Milliseconds are added, but Format drops them again. Adding 500 to a whole second
            // therefore shows no change.
            case "ms": value = value.AddMilliseconds(n); break;
            // The default branch serves d, dy and dw alike, and all three add days.
            default: value = value.AddDays(n); break;
        }
        return value.ToString(Format, CultureInfo.InvariantCulture);
    }
    /// <summary>
    /// Counts the part's boundaries crossed from start to end, as SQL Server does: from 23:59 to
    /// 00:01 of the next day is one day, from 31 Dec to 1 Jan is one year.
    /// </summary>
    internal static object Diff(object part, object start, object end)
    {
        if (IsNull(start) || IsNull(end)) return null;
        DateTime a = Parse(start), b = Parse(end);
        switch (Unit(part))
        {
            // Only the year fields are compared, so the last day of one year to the first day of
            // the next gives 1, while January to December of the same year gives 0.
            case "yy": return (long)(b.Year - a.Year);
            // Each date becomes a quarter count, Year*4 + (Month-1)/3. November of one year
            // (quarter index 3) to February of the next (index 0) gives 4 + 0 - 3 = 1.
            case "q": return (long)(b.Year * 4 + (b.Month - 1) / 3 - a.Year * 4 - (a.Month - 1) / 3);
            case "m": return (long)(b.Year * 12 + b.Month - a.Year * 12 - a.Month);
            // Both dates are moved back to the Sunday that starts their week (DayOfWeek counts
            // Sunday as 0), so the day gap is always a multiple of 7. For example, a Saturday to
            // the following Sunday gives 7 days, which is 1 week.
            case "wk": return (long)(b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).Days / 7;
            // Ticks are truncated to whole units before subtracting, which counts boundaries
            // crossed. So 10:59:59 to 11:00:00 is 1 hour, and 11:00:00 to 11:59:59 is 0. An end
            // before the start gives a negative count.
            case "hh": return b.Ticks / TimeSpan.TicksPerHour - a.Ticks / TimeSpan.TicksPerHour;
            case "mi": return b.Ticks / TimeSpan.TicksPerMinute - a.Ticks / TimeSpan.TicksPerMinute;
            case "ss": return b.Ticks / TimeSpan.TicksPerSecond - a.Ticks / TimeSpan.TicksPerSecond;
            case "ms": return b.Ticks / TimeSpan.TicksPerMillisecond - a.Ticks / TimeSpan.TicksPerMillisecond;
            // The default covers d, dy and dw, so all three count the midnights crossed.
            default: return b.Ticks / TimeSpan.TicksPerDay - a.Ticks / TimeSpan.TicksPerDay;
        }
    }
    /// <summary>
    /// Weeks start on Sunday and 1 January is in week 1; the weekday of Sunday is 1.
    /// </summary>
    internal static object Part(object part, object date)
    {
        if (IsNull(date)) return null;
        DateTime value = Parse(date);
        switch (Unit(part))
        {
            case "yy": return (long)value.Year;
            // For example, May gives (5-1)/3+1 = 2.
            case "q": return (long)((value.Month - 1) / 3 + 1);
            case "m": return (long)value.Month;
            case "dy": return (long)value.DayOfYear;
            // Adds the weekday of the 1st of January (Sunday 0 to Saturday 6) so that week 1 is
            // padded back to a Sunday. If the 1st of January is a Saturday, day 2 gives (1+6)/7+1
            // = 2, so week 2 begins on that Sunday.
            case "wk": return (long)((value.DayOfYear - 1 + (int)new DateTime(value.Year, 1, 1).DayOfWeek) / 7 + 1);
            // DayOfWeek is 0 for Sunday, so Sunday gives 1 and Saturday gives 7.
            case "dw": return (long)value.DayOfWeek + 1;
            case "hh": return (long)value.Hour;
            case "mi": return (long)value.Minute;
            case "ss": return (long)value.Second;
            case "ms": return (long)value.Millisecond;
            // Reached only for d, since Unit throws on any unknown name.
            default: return (long)value.Day;
        }
    }
    /// <summary>
    /// CONVERT to a character type (a date given with a style is written in that style, then cut
    /// to the type's length, so VARCHAR(10) with style 120 gives yyyy-MM-dd), to a date type, or
    /// to DECIMAL/NUMERIC; other types leave the value as it is.
    /// </summary>
    internal static object ConvertTo(object type, object value, object style)
    {
        if (IsNull(value)) return null;
        // Captures the type name and an optional first number in parentheses: 'NVARCHAR(20)' gives
        // NVARCHAR and 20, and 'DECIMAL(10,2)' gives DECIMAL and 10. A null or empty type matches
        // nothing, which leaves the name empty and returns the value unchanged.
        Match match = Regex.Match(Convert.ToString(type, CultureInfo.InvariantCulture), @"^\s*(\w+)\s*(?:\(\s*(\d+))?");
        string name = match.Groups[1].Value.ToUpperInvariant();
        // Every name ending in CHAR (CHAR, VARCHAR, NCHAR, NVARCHAR) takes this branch, and it is
        // tested before the DATE check.
        if (name.EndsWith("CHAR"))
        {
            string text = Convert.ToString(value, CultureInfo.InvariantCulture);
            DateTime date;
            // Without a style, the text is kept as it is even when it is a date. With a style,
            // only text that DateTime.TryParse accepts is reformatted.
            if (!IsNull(style) && DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out date)) text = date.ToString(StyleFormat(style), CultureInfo.InvariantCulture);
            // The length cut is applied after restyling, so CHAR(4) on 'abcdef' gives 'abcd'. When
            // no length is given, nothing is cut.
            if (match.Groups[2].Success && text.Length > int.Parse(match.Groups[2].Value)) text = text.Substring(0, int.Parse(match.Groups[2].Value));
            return text;
        }
        // Any name containing DATE, such as DATETIME or SMALLDATETIME, gives the full format,
        // while exactly DATE gives the date alone. Text that cannot be parsed throws here.
        if (name.Contains("DATE")) return Parse(value).ToString(name == "DATE" ? "yyyy-MM-dd" : Format, CultureInfo.InvariantCulture);
        // DECIMAL and NUMERIC become double, and the precision and scale in parentheses are not
        // applied.
        if (name == "DECIMAL" || name == "NUMERIC") return Convert.ToDouble(value, CultureInfo.InvariantCulture);
        // Other types, such as INT, return the value untouched.
        return value;
    }
    private static string StyleFormat(object style)
    {
        // Only these five style numbers have their own pattern; any other, such as 120, falls back
        // to Format.
        switch (Convert.ToInt32(style, CultureInfo.InvariantCulture))
        {
            case 23: return "yyyy-MM-dd";
            case 102: return "yyyy.MM.dd";
            case 111: return "yyyy/MM/dd";
            case 112: return "yyyyMMdd";
            case 108: return "HH:mm:ss";
            default: return Format;
        }
    }
}
