// Stand-in for SQL Server's storage and built-in functions: one in-memory SQLite database (dbo as main, each
// other schema attached), the table catalog with the T-SQL column types, and the T-SQL functions the project's
// queries call (GETUTCDATE, NEWID, DATEADD, DATEDIFF, HASHBYTES, CAST/CONVERT, ...) registered on it.
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace Stubs.SqlServer;

/// <summary>
/// Holds one in-memory SQLite connection in place of SQL Server storage. Scripts load as batches
/// split at GO, and TableInfo entries record each table's T-SQL column types. The T-SQL built-ins
/// run as SQLite functions on values kept as text dates, text GUIDs, long and double.
/// </summary>
public sealed class TableInfo
{
    public string Schema, Name;
    public List<(string Name, string Type, bool Identity)> Columns = new();
}

public sealed class Database
{
    public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
    public SqliteConnection Connection { get; }
    public SemaphoreSlim Lock { get; } = new(1, 1);
    public Dictionary<string, TableInfo> Tables { get; } = new(StringComparer.OrdinalIgnoreCase);
    public HashSet<string> Schemas { get; } = new(StringComparer.OrdinalIgnoreCase) { "dbo" };
    int _tempId;

    public Database()
    {
        Connection = new SqliteConnection("Data Source=:memory:");
        Connection.Open();
        RegisterFunctions(Connection);
    }

    public int NextTempId() => Interlocked.Increment(ref _tempId);

    public void LoadScripts(IEnumerable<string> paths)
    {
        var session = new Session(this) { DatabaseName = "master" };
        foreach (var path in paths)
        {
            foreach (var batch in TSqlText.SplitGo(File.ReadAllText(path)))
            {
                if (string.IsNullOrWhiteSpace(batch)) continue;
                var outcome = session.ExecuteBatch(batch, new Dictionary<string, object>());
                if (outcome.Error != null)
                    throw new InvalidOperationException($"{Path.GetFileName(path)}: {outcome.Error.Message}");
            }
        }
        session.Close();
    }

    /// <summary>The T-SQL type of a column name, when every table that has it agrees.</summary>
    public string ColumnType(string column)
    {
        string found = null;
        foreach (var t in Tables.Values)
            foreach (var c in t.Columns)
                if (c.Name.Equals(column, StringComparison.OrdinalIgnoreCase))
                {
                    if (found != null && !BaseType(found).Equals(BaseType(c.Type), StringComparison.OrdinalIgnoreCase)) return null;
                    found = c.Type;
                }
        return found;
    }

    public static string BaseType(string type)
    {
        if (type == null) return null;
        int p = type.IndexOf('(');
        return (p < 0 ? type : type[..p]).Trim().ToLowerInvariant();
    }

    public static bool IsCharType(string type) =>
        BaseType(type) is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname" or "xml";

    static readonly Regex UsDate = new(@"^\d{1,2}/\d{1,2}/\d{4}( \d{1,2}:\d{2}(:\d{2}(\.\d+)?)?( ?[AaPp][Mm])?)?$");
    static readonly Regex IsoDateTime = new(@"^\d{4}-\d{2}-\d{2}([ T]\d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$");
    static readonly Regex GuidText = new(@"^\{?[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{12}\}?$");

    /// <summary>String literals that SQL Server would convert: dates to one sortable form, GUIDs to lower case.</summary>
    public static string NormalizeLiteral(string s)
    {
        if (s.Length >= 8 && s.Length <= 30 && char.IsDigit(s[0]) && (UsDate.IsMatch(s) || IsoDateTime.IsMatch(s)) &&
            DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d))
            return d.ToString(DateFormat, CultureInfo.InvariantCulture);
        if (s.Length >= 36 && s.Length <= 38 && GuidText.IsMatch(s)) return s.Trim('{', '}').ToLowerInvariant();
        return s;
    }

    /// <summary>A CLR value as SQLite stores it here.</summary>
    public static object ToSqlite(object v) => v switch
    {
        null or DBNull => DBNull.Value,
        Guid g => g.ToString(),
        DateTime d => d.ToString(DateFormat, CultureInfo.InvariantCulture),
        DateOnly d => d.ToDateTime(TimeOnly.MinValue).ToString(DateFormat, CultureInfo.InvariantCulture),
        TimeSpan t => t.ToString(),
        bool b => b ? 1L : 0L,
        decimal m => (double)m,
        int i => (long)i,
        short s => (long)s,
        byte b => (long)b,
        _ => v,
    };

    public static DateTime ParseDate(object v)
    {
        if (v is DateTime d) return d;
        var s = Convert.ToString(v, CultureInfo.InvariantCulture);
        if (DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
        throw new TSqlException(241, $"Conversion failed when converting date and/or time from character string.");
    }

    static string Now(bool utc) => (utc ? DateTime.UtcNow : DateTime.Now).ToString(DateFormat, CultureInfo.InvariantCulture);

    /// <summary>CAST / CONVERT to a T-SQL type, on SQLite values.</summary>
    public static object Cast(object v, string type)
    {
        if (v == null || v is DBNull) return DBNull.Value;
        string bt = BaseType(type);
        var inv = CultureInfo.InvariantCulture;
        switch (bt)
        {
            case "int": case "bigint": case "smallint": case "tinyint":
                if (v is long) return v;
                if (v is double dd) return (long)Math.Truncate(dd);
                if (v is string si)
                {
                    si = si.Trim();
                    if (long.TryParse(si, NumberStyles.Integer, inv, out var l)) return l;
                    // A string with a fraction such as '1.5' truncates to 1 here, whereas SQL
                    // Server's CAST of such a varchar to int fails with error 245.
                    if (decimal.TryParse(si, NumberStyles.Float, inv, out var dm)) return (long)Math.Truncate(dm);
                    throw new TSqlException(245, $"Conversion failed when converting the varchar value '{si}' to data type {bt}.");
                }
                return Convert.ToInt64(v, inv);
            case "bit":
                if (v is string sb)
                {
                    if (sb.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1L;
                    if (sb.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0L;
                    if (double.TryParse(sb, NumberStyles.Float, inv, out var bd)) return bd != 0 ? 1L : 0L;
                    throw new TSqlException(245, $"Conversion failed when converting the varchar value '{sb}' to data type bit.");
                }
                return Convert.ToDouble(v, inv) != 0 ? 1L : 0L;
            case "decimal": case "numeric": case "money": case "smallmoney": case "float": case "real":
            {
                // Decimal, numeric and money values become double here, so they lose the exact
                // precision SQL Server keeps for those types.
                double x = v is string sd ? double.Parse(sd.Trim(), NumberStyles.Float, inv) : Convert.ToDouble(v, inv);
                var m = Regex.Match(type, @"\(\s*\d+\s*,\s*(\d+)\s*\)");
                int scale = m.Success ? int.Parse(m.Groups[1].Value) : bt is "money" or "smallmoney" ? 4 : bt is "decimal" or "numeric" ? 0 : -1;
                return scale >= 0 ? Math.Round(x, scale, MidpointRounding.AwayFromZero) : x;
            }
            case "uniqueidentifier":
                if (v is byte[] gb && gb.Length == 16) return new Guid(gb).ToString();
                if (Guid.TryParse(Convert.ToString(v, inv), out var g)) return g.ToString();
                throw new TSqlException(8169, "Conversion failed when converting from a character string to uniqueidentifier.");
            case "datetime": case "datetime2": case "smalldatetime": case "datetimeoffset":
                return ParseDate(v).ToString(DateFormat, inv);
            case "date":
                // The result still carries a 00:00:00.000 time in its text, while SQL Server's
                // date type holds no time part at all.
                return ParseDate(v).Date.ToString(DateFormat, inv);
            case "char": case "varchar": case "nchar": case "nvarchar": case "text": case "ntext": case "sysname":
            {
                string s = v switch
                {
                    byte[] b => bt.StartsWith('n') ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b),
                    double d => d.ToString(inv),
                    _ => Convert.ToString(v, inv),
                };
                // With no length given, the whole string is kept here; SQL Server's CAST or
                // CONVERT to char or varchar without a length cuts the value to 30 characters.
                var m = Regex.Match(type, @"\(\s*(\d+)\s*\)");
                if (m.Success && int.Parse(m.Groups[1].Value) is int len && len > 0 && s.Length > len) s = s[..len];
                return s;
            }
            case "varbinary": case "binary": case "image":
                if (v is byte[]) return v;
                if (v is string sv) return Encoding.Latin1.GetBytes(sv);
                // Every integer becomes 4 big-endian bytes here, while SQL Server gives 8 bytes
                // when the source is a bigint.
                if (v is long lv) return BitConverter.GetBytes((int)lv).Reverse().ToArray();
                return v;
            default:
                return v;
        }
    }

    static object DateAdd(string part, long n, object d)
    {
        if (d == null || d is DBNull) return DBNull.Value;
        var dt = ParseDate(d);
        dt = part.ToLowerInvariant() switch
        {
            "year" or "yy" or "yyyy" => dt.AddYears((int)n),
            "quarter" or "qq" or "q" => dt.AddMonths(3 * (int)n),
            "month" or "mm" or "m" => dt.AddMonths((int)n),
            "day" or "dd" or "d" or "dayofyear" or "dy" or "y" or "weekday" or "dw" or "w" => dt.AddDays(n),
            "week" or "wk" or "ww" => dt.AddDays(7 * n),
            "hour" or "hh" => dt.AddHours(n),
            "minute" or "mi" or "n" => dt.AddMinutes(n),
            "second" or "ss" or "s" => dt.AddSeconds(n),
            "millisecond" or "ms" => dt.AddMilliseconds(n),
            _ => throw new TSqlException(155, $"'{part}' is not a recognized dateadd option."),
        };
        return dt.ToString(DateFormat, CultureInfo.InvariantCulture);
    }

    static object DateDiff(string part, object a, object b)
    {
        if (a == null || a is DBNull || b == null || b is DBNull) return DBNull.Value;
        var x = ParseDate(a);
        var y = ParseDate(b);
        static long Floor(DateTime d, long unit) => d.Ticks / unit;
        return part.ToLowerInvariant() switch
        {
            "year" or "yy" or "yyyy" => (long)(y.Year - x.Year),
            "quarter" or "qq" or "q" => (long)((y.Year - x.Year) * 4 + (y.Month - 1) / 3 - (x.Month - 1) / 3),
            "month" or "mm" or "m" => (long)((y.Year - x.Year) * 12 + y.Month - x.Month),
            "day" or "dd" or "d" or "dayofyear" or "dy" or "y" => (long)(y.Date - x.Date).TotalDays,
            "week" or "wk" or "ww" => (long)((y.Date.AddDays(-(int)y.DayOfWeek) - x.Date.AddDays(-(int)x.DayOfWeek)).TotalDays / 7),
            "hour" or "hh" => Floor(y, TimeSpan.TicksPerHour) - Floor(x, TimeSpan.TicksPerHour),
            "minute" or "mi" or "n" => Floor(y, TimeSpan.TicksPerMinute) - Floor(x, TimeSpan.TicksPerMinute),
            "second" or "ss" or "s" => Floor(y, TimeSpan.TicksPerSecond) - Floor(x, TimeSpan.TicksPerSecond),
            "millisecond" or "ms" => Floor(y, TimeSpan.TicksPerMillisecond) - Floor(x, TimeSpan.TicksPerMillisecond),
            _ => throw new TSqlException(155, $"'{part}' is not a recognized datediff option."),
        };
    }

    static object DatePart(string part, object d)
    {
        if (d == null || d is DBNull) return DBNull.Value;
        var dt = ParseDate(d);
        // Weekday counts Sunday as 1, as SQL Server does under its default DATEFIRST of 7, but SET
        // DATEFIRST has no effect here. Week and millisecond throw here, though SQL Server's
        // DATEPART accepts them.
        return part.ToLowerInvariant() switch
        {
            "year" or "yy" or "yyyy" => (long)dt.Year,
            "quarter" or "qq" or "q" => (long)((dt.Month - 1) / 3 + 1),
            "month" or "mm" or "m" => (long)dt.Month,
            "day" or "dd" or "d" => (long)dt.Day,
            "dayofyear" or "dy" or "y" => (long)dt.DayOfYear,
            "weekday" or "dw" or "w" => (long)dt.DayOfWeek + 1,
            "hour" or "hh" => (long)dt.Hour,
            "minute" or "mi" or "n" => (long)dt.Minute,
            "second" or "ss" or "s" => (long)dt.Second,
            _ => throw new TSqlException(155, $"'{part}' is not a recognized datepart option."),
        };
    }

    static object HashBytes(string algorithm, object v, bool unicode)
    {
        if (v == null || v is DBNull) return DBNull.Value;
        byte[] data = v switch
        {
            byte[] b => b,
            string s => unicode ? Encoding.Unicode.GetBytes(s) : Encoding.Latin1.GetBytes(s),
            _ => Encoding.Latin1.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)),
        };
        return algorithm.ToUpperInvariant() switch
        {
            "MD5" => MD5.HashData(data),
            "SHA" or "SHA1" => SHA1.HashData(data),
            "SHA2_256" => SHA256.HashData(data),
            "SHA2_512" => SHA512.HashData(data),
            _ => throw new TSqlException(8116, $"Argument data type is invalid for argument 1 of hashbytes function."),
        };
    }

    static void RegisterFunctions(SqliteConnection c)
    {
        c.CreateFunction("getdate", () => Now(false), isDeterministic: false);
        c.CreateFunction("sysdatetime", () => Now(false), isDeterministic: false);
        c.CreateFunction("getutcdate", () => Now(true), isDeterministic: false);
        c.CreateFunction("sysutcdatetime", () => Now(true), isDeterministic: false);
        c.CreateFunction("newid", () => Guid.NewGuid().ToString(), isDeterministic: false);
        c.CreateFunction("dateadd", (string p, long n, object d) => DateAdd(p, n, d));
        c.CreateFunction("datediff", (string p, object a, object b) => DateDiff(p, a, b));
        c.CreateFunction("datepart", (string p, object d) => DatePart(p, d));
        c.CreateFunction("year", (object d) => DatePart("year", d));
        c.CreateFunction("month", (object d) => DatePart("month", d));
        c.CreateFunction("day", (object d) => DatePart("day", d));
        c.CreateFunction("tsql_cast", (object v, string t) => Cast(v, t));
        c.CreateFunction("hashbytes", (string a, object v, long unicode) => HashBytes(a, v, unicode != 0));
        c.CreateFunction("tsql_len", (object v) => v == null || v is DBNull ? (object)DBNull.Value : (long)Convert.ToString(v, CultureInfo.InvariantCulture).TrimEnd(' ').Length);
        c.CreateFunction("tsql_add", (object a, object b) => Add(a, b));
    }

    /// <summary>+ where the operand types are known only at run time: strings join, numbers add.</summary>
    static object Add(object a, object b)
    {
        if (a == null || a is DBNull || b == null || b is DBNull) return DBNull.Value;
        if (a is string sa && b is string sb) return sa + sb;
        if (a is long la && b is long lb) return la + lb;
        return Convert.ToDouble(a, CultureInfo.InvariantCulture) + Convert.ToDouble(b, CultureInfo.InvariantCulture);
    }
}
