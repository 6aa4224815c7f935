// Stand-in for the Access (Jet) SQL dialect of DAO: the statements the callers send are read by SQLite, so the few Jet
// forms they use are put in SQLite's: "SELECT TOP n …" as "SELECT … LIMIT n", a date literal #MM/dd/yyyy HH:mm:ss# as
// 'yyyy-MM-dd HH:mm:ss'.
using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace DAO
{
    internal static class JetSql
    {
        internal static string ToSqlite(string sql)
        {
            sql = Regex.Replace(sql, @"#(\d{1,2}/\d{1,2}/\d{4}(?: \d{1,2}:\d{2}(?::\d{2})?)?)#", m =>
                "'" + DateTime.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'");
            var top = Regex.Match(sql, @"^\s*SELECT\s+TOP\s+(\d+)\s", RegexOptions.IgnoreCase);
            if (top.Success)
                sql = "SELECT " + sql.Substring(top.Length) + " LIMIT " + top.Groups[1].Value;
            return sql;
        }
    }
}
