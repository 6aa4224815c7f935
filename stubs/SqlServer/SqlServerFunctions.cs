// Stand-in for Microsoft SQL Server: the built-in T-SQL functions the project's statements use, registered on SQLite.
using System;
using System.Globalization;
using System.Linq;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    public static class SqlServerFunctions
    {
        public const string DateFormat = "yyyy-MM-dd HH:mm:ss.FFFFFFF";

        internal static void Register(SqliteConnection c)
        {
            // The time comes back as text in DateFormat, not as a datetime value.
            c.CreateFunction("GETDATE", () => DateTime.Now.ToString(DateFormat, CultureInfo.InvariantCulture));
            c.CreateFunction("SYSDATETIME", () => DateTime.Now.ToString(DateFormat, CultureInfo.InvariantCulture));
            c.CreateFunction("GETUTCDATE", () => DateTime.UtcNow.ToString(DateFormat, CultureInfo.InvariantCulture));
            c.CreateFunction("NEWID", () => Guid.NewGuid().ToString().ToUpperInvariant());
            // CHARINDEX(find, text): 1-based position of find in text (case-insensitive as SQL Server's default collation), 0 when absent
            c.CreateFunction("CHARINDEX", (object f, object t) => IsNull(f) || IsNull(t) ? null : (object)(Convert.ToString(t, CultureInfo.InvariantCulture).IndexOf(Convert.ToString(f, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase) + 1), true);
            c.CreateFunction("LEN", (object a) => IsNull(a) ? null : (object)Convert.ToString(a, CultureInfo.InvariantCulture).TrimEnd(' ').Length, true);
            // CHARINDEX(find, text[, start]): 1-based position of find in text (case-insensitive as the default collation), 0 when absent
            c.CreateFunction("CHARINDEX", (object f, object a) => IsNull(f) || IsNull(a) ? null : (object)(long)(Convert.ToString(a, CultureInfo.InvariantCulture).IndexOf(Convert.ToString(f, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase) + 1), true);
            // STUFF(text, start, length, insert): the text with length characters from start (1-based) replaced
            c.CreateFunction("STUFF", (object a, long start, long length, object ins) =>
            {
                if (IsNull(a)) return null;
                var t = Convert.ToString(a, CultureInfo.InvariantCulture);
                if (start < 1 || start > t.Length || length < 0) return null;
                var from = (int)start - 1;
                return (object)(t.Substring(0, from) + Convert.ToString(ins, CultureInfo.InvariantCulture) + t.Substring(Math.Min(t.Length, from + (int)length)));
            }, true);
            // the XML split idiom (TSqlTranslator): each part of a path TRY_CONVERT to int, the parts that are none left out
            c.CreateFunction("TSQL_INTPATH", (object a, string split, string join) =>
            {
                if (IsNull(a)) return null;
                var parts = Convert.ToString(a, CultureInfo.InvariantCulture).Split(new[] { split }, StringSplitOptions.None)
                                   .Select(p => p.Trim().Length == 0 ? "0" : int.TryParse(p.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out var n) ? n.ToString(CultureInfo.InvariantCulture) : null)
                                   .Where(p => p != null).ToList();
                return parts.Count == 0 ? null : string.Join(join, parts);
            }, true);
            // USER_NAME(id): the name of a database principal (sys.database_principals, filled by a seed)
            c.CreateFunction("USER_NAME", (object id) => UserName(c, id));
            c.CreateFunction("REVERSE", (object a) => IsNull(a) ? null : (object)new string(Convert.ToString(a, CultureInfo.InvariantCulture).Reverse().ToArray()), true);
            c.CreateFunction("DATEADD", (string part, long n, object date) => IsNull(date) ? null : Format(DateAdd(part, n, ToDate(date))), true);
            // value + n as T-SQL does it: a datetime moves by n days, a number adds n
            c.CreateFunction("TSQL_ADD", (object a, long n) => IsNull(a) ? null : AddNumber(a, n), true);
            c.CreateFunction("DATEDIFF", (string part, object a, object b) => IsNull(a) || IsNull(b) ? null : (object)DateDiff(part, ToDate(a), ToDate(b)), true);
            c.CreateFunction("DATEPART", (string part, object a) => IsNull(a) ? null : (object)DatePart(part, ToDate(a)), true);
            c.CreateFunction("TSQL_CONVERT", (string type, object value, object style) => ConvertValue(type, value, style), true);
            c.CreateFunction("DBTS_BLOB", (long v) => RowVersion(v), true);
            c.CreateFunction("OBJECT_ID", (string name) => ObjectId(c, name));
            // The type argument is ignored, so an object of any type with that name matches, where
            // SQL Server gives NULL for an object of another type.
            c.CreateFunction("OBJECT_ID", (string name, string type) => ObjectId(c, name));
            c.CreateFunction("COL_LENGTH", (string table, string column) => ColLength(c, table, column));
            // A string counts only if it parses as a decimal, so '$' or a lone sign gives 0, where
            // SQL Server gives 1; any non-string value gives 1.
            c.CreateFunction("ISNUMERIC", (object a) => IsNull(a) ? 0L : (a is string t ? (decimal.TryParse(t.Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, out _) ? 1L : 0L) : 1L), true);
            c.CreateFunction("YEAR", (object a) => IsNull(a) ? null : (object)ToDate(a).Year, true);
            c.CreateFunction("MONTH", (object a) => IsNull(a) ? null : (object)ToDate(a).Month, true);
            c.CreateFunction("DAY", (object a) => IsNull(a) ? null : (object)ToDate(a).Day, true);
            // A negative n gives an empty string here, where SQL Server's LEFT and RIGHT raise an
            // error.
            c.CreateFunction("TSQL_LEFT", (object a, long n) => IsNull(a) ? null : Convert.ToString(a, CultureInfo.InvariantCulture) is string t ? t.Substring(0, (int)Math.Min(Math.Max(n, 0), t.Length)) : null, true);
            c.CreateFunction("TSQL_RIGHT", (object a, long n) => IsNull(a) ? null : Convert.ToString(a, CultureInfo.InvariantCulture) is string t ? t.Substring(t.Length - (int)Math.Min(Math.Max(n, 0), t.Length)) : null, true);
            c.CreateFunction("TSQL_FORMAT", (object a, string format) => IsNull(a) ? null : a is string fs ? (TryDate(fs, out var fd) ? fd.ToString(format, CultureInfo.InvariantCulture) : fs)
                                                                                    : Convert.ToDecimal(a, CultureInfo.InvariantCulture).ToString(format, CultureInfo.InvariantCulture), true);
        }

        /// <summary>A rowversion value: the counter as 8 bytes, most significant first.</summary>
        public static byte[] RowVersion(long v)
        {
            var b = BitConverter.GetBytes(v);
            if (BitConverter.IsLittleEndian) Array.Reverse(b);
            return b;
        }

        private static string Bare(string name) => name.Replace("[", "").Replace("]", "").Split('.').Last().Trim();

        private static object ObjectId(SqliteConnection c, string name)
        {
            if (name == null) return null;
            using (var cmd = c.CreateCommand())
            {
                cmd.CommandText = "SELECT rowid FROM sqlite_master WHERE name = $n COLLATE NOCASE LIMIT 1";
                cmd.Parameters.AddWithValue("$n", Bare(name));
                var v = cmd.ExecuteScalar();
                if (v != null) return v;
                cmd.CommandText = "SELECT 1 FROM sqlite_master WHERE name = '__procedures'";
                if (cmd.ExecuteScalar() == null) return null;
                cmd.CommandText = "SELECT -rowid FROM __procedures WHERE Name = $n COLLATE NOCASE";
                return cmd.ExecuteScalar();
            }
        }

        private static object UserName(SqliteConnection c, object id)
        {
            using (var cmd = c.CreateCommand())
            {
                cmd.CommandText = "SELECT name FROM __database_principals WHERE principal_id = $i";
                cmd.Parameters.AddWithValue("$i", id ?? DBNull.Value);
                return cmd.ExecuteScalar();
            }
        }

        private static object ColLength(SqliteConnection c, string table, string column)
        {
            if (table == null || column == null) return null;
            using (var cmd = c.CreateCommand())
            {
                cmd.CommandText = "SELECT type FROM pragma_table_info($t) WHERE name = $c COLLATE NOCASE";
                cmd.Parameters.AddWithValue("$t", Bare(table));
                cmd.Parameters.AddWithValue("$c", column);
                var type = cmd.ExecuteScalar() as string;
                if (type == null) return null;
                var m = System.Text.RegularExpressions.Regex.Match(type, @"\((\d+)");
                // This is the declared length, not bytes: nvarchar(50) gives 50 where SQL Server
                // gives 100, and int gives 8 where SQL Server gives 4.
                return m.Success ? long.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture) : 8L;
            }
        }

        /// <summary>CONVERT(type, value[, style]) and CAST to date types.</summary>
        public static object ConvertValue(string type, object value, object style)
        {
            if (IsNull(value)) return null;
            var ci = CultureInfo.InvariantCulture;
            var t = type.ToLowerInvariant();
            int len = -1;
            int p = t.IndexOf('(');
            if (p >= 0)
            {
                int.TryParse(t.Substring(p + 1).TrimEnd(')', ' '), NumberStyles.Integer, ci, out len);
                t = t.Substring(0, p).Trim();
            }
            int? st = IsNull(style) ? (int?)null : System.Convert.ToInt32(style, ci);
            switch (t)
            {
                case "int": case "bigint": case "smallint": case "tinyint": case "bit":
                    // A string such as '1.5' is truncated to 1, where SQL Server fails to convert
                    // it to int; no range check is made for smallint, tinyint or int.
                    long n;
                    if (value is byte[] bytes)
                    {
                        n = 0;
                        foreach (var x in bytes) n = (n << 8) | x;
                    }
                    else if (value is string s) n = (long)decimal.Parse(s.Trim(), NumberStyles.Any, ci);
                    else n = (long)System.Convert.ToDecimal(value, ci);
                    return t == "bit" ? (n != 0 ? 1L : 0L) : n;
                case "decimal": case "numeric": case "money": case "smallmoney": case "float": case "real":
                    if (value is byte[] mb && t.EndsWith("money")) return mb.Aggregate(0L, (a, x) => (a << 8) | x) / 10000.0;
                    // Every exact numeric type comes back as a double here, so decimal and money
                    // lose the exact scale SQL Server keeps.
                    return value is string ds ? double.Parse(ds.Trim(), NumberStyles.Any, ci) : System.Convert.ToDouble(value, ci);
                case "date":
                    return Format(ParseDate(value, st).Date);
                case "datetime": case "datetime2": case "smalldatetime":
                    return Format(ParseDate(value, st));
                case "uniqueidentifier":
                    return System.Convert.ToString(value, ci).ToUpperInvariant();
                case "timestamp": case "rowversion": case "varbinary": case "binary":
                    if (value is byte[]) return value;
                    // A string is read as a number, where SQL Server converts a string to binary
                    // as its character bytes.
                    var bv = RowVersion(System.Convert.ToInt64(value is string bs0 ? decimal.Parse(bs0, NumberStyles.Any, ci) : value, ci));
                    return len > 0 && len < 8 ? bv.Skip(8 - len).ToArray() : bv;
                default:
                    string text;
                    if (st.HasValue && (value is string || value is DateTime) && TryDate(value, out var d))
                        text = d.ToString(StyleFormat(st.Value), ci);
                    else
                        text = System.Convert.ToString(value, ci);
                    return len > 0 && text.Length > len ? text.Substring(0, len) : text;
            }
        }

        private static string StyleFormat(int style)
        {
            switch (style)
            {
                case 103: return "dd/MM/yyyy";
                case 104: return "dd.MM.yyyy";
                case 105: return "dd-MM-yyyy";
                case 106: return "dd MMM yyyy";
                case 108: return "HH:mm:ss";
                case 112: return "yyyyMMdd";
                case 23: return "yyyy-MM-dd";
                case 120: return "yyyy-MM-dd HH:mm:ss";
                case 126: return "yyyy-MM-ddTHH:mm:ss.fff";
                // Any other style, 101 among them, gives style 121's form here, where SQL Server
                // has a form of its own for each style.
                default: return "yyyy-MM-dd HH:mm:ss.fff";
            }
        }

        private static bool TryDate(object v, out DateTime d)
        {
            if (v is DateTime dt) { d = dt; return true; }
            return DateTime.TryParseExact(System.Convert.ToString(v, CultureInfo.InvariantCulture), new[] { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF" },
                CultureInfo.InvariantCulture, DateTimeStyles.None, out d);
        }

        private static DateTime ParseDate(object value, int? style)
        {
            if (value is string s && style.HasValue
                && DateTime.TryParseExact(s.Trim(), StyleFormat(style.Value), CultureInfo.InvariantCulture, DateTimeStyles.None, out var d))
                return d;
            return ToDate(value);
        }

        private static bool IsNull(object o) => o == null || o is DBNull;

        private static object AddNumber(object a, long n)
        {
            if (a is string t && t.Length >= 10 && t[4] == '-' && t[7] == '-' && DateTime.TryParse(t, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d))
                return Format(d.AddDays(n));
            if (a is long || a is int || a is short || a is byte) return Convert.ToInt64(a, CultureInfo.InvariantCulture) + n;
            if (a is decimal m) return m + n;
            return Convert.ToDouble(a, CultureInfo.InvariantCulture) + n;
        }

        internal static object ToSqlite(object value)
        {
            switch (value)
            {
                case null: return null;
                case DBNull _: return null;
                case DateTime d: return Format(d);
                case decimal m: return (double)m;
                case Guid g: return g.ToString().ToUpperInvariant();
                case bool b: return b ? 1L : 0L;
                default: return value;
            }
        }

        public static string Format(DateTime d) => d.ToString(DateFormat, CultureInfo.InvariantCulture);

        public static DateTime ToDate(object o)
        {
            if (o is DateTime d) return d;
            if (o is string s) return DateTime.Parse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces);
            // a number is days since 1900-01-01, as SQL Server converts it (DATEDIFF(month, 0, d), DATEADD(month, n, 0))
            return new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(o, CultureInfo.InvariantCulture));
        }

        private static DateTime DateAdd(string part, long n, DateTime d)
        {
            switch (part.ToLowerInvariant())
            {
                case "year": case "yy": case "yyyy": return d.AddYears((int)n);
                case "quarter": case "qq": case "q": return d.AddMonths(3 * (int)n);
                case "month": case "mm": case "m": return d.AddMonths((int)n);
                case "week": case "wk": case "ww": return d.AddDays(7 * n);
                case "hour": case "hh": return d.AddHours(n);
                case "minute": case "mi": case "n": return d.AddMinutes(n);
                case "second": case "ss": case "s": return d.AddSeconds(n);
                case "millisecond": case "ms": return d.AddMilliseconds(n);
                // Any other name, microsecond and nanosecond among them, adds days here, where SQL
                // Server adds those units or rejects an unknown name.
                default: return d.AddDays(n); // day, dd, d, dayofyear, weekday
            }
        }

        private static long DateDiff(string part, DateTime a, DateTime b)
        {
            switch (part.ToLowerInvariant())
            {
                case "year": case "yy": case "yyyy": return b.Year - a.Year;
                case "quarter": case "qq": case "q": return (b.Year - a.Year) * 4 + (b.Month - 1) / 3 - (a.Month - 1) / 3;
                case "month": case "mm": case "m": return (b.Year - a.Year) * 12 + b.Month - a.Month;
                case "week": case "wk": case "ww": return (long)(b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).TotalDays / 7;
                case "hour": case "hh": return (long)(new DateTime(b.Year, b.Month, b.Day, b.Hour, 0, 0) - new DateTime(a.Year, a.Month, a.Day, a.Hour, 0, 0)).TotalHours;
                case "minute": case "mi": case "n": return (long)(b.AddSeconds(-b.Second).AddMilliseconds(-b.Millisecond) - a.AddSeconds(-a.Second).AddMilliseconds(-a.Millisecond)).TotalMinutes;
                case "second": case "ss": case "s": return (long)(b.AddMilliseconds(-b.Millisecond) - a.AddMilliseconds(-a.Millisecond)).TotalSeconds;
                default: return (long)(b.Date - a.Date).TotalDays;
            }
        }

        private static int DatePart(string part, DateTime d)
        {
            switch (part.ToLowerInvariant())
            {
                case "year": case "yy": case "yyyy": return d.Year;
                case "quarter": case "qq": case "q": return (d.Month - 1) / 3 + 1;
                case "month": case "mm": case "m": return d.Month;
                case "dayofyear": case "dy": case "y": return d.DayOfYear;
                // Sunday is always 1 here, as under SQL Server's default DATEFIRST 7 for
                // us_english; SET DATEFIRST has no effect.
                case "weekday": case "dw": return (int)d.DayOfWeek + 1;
                case "hour": case "hh": return d.Hour;
                case "minute": case "mi": case "n": return d.Minute;
                case "second": case "ss": case "s": return d.Second;
                case "iso_week": case "isowk": case "isoww":
                    return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d.AddDays(d.DayOfWeek == DayOfWeek.Sunday ? -3 : 4 - (int)d.DayOfWeek), CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday);
                // Any other name, week among them, gives the day of the month, where SQL Server
                // gives the week number for week.
                default: return d.Day;
            }
        }
    }
}
