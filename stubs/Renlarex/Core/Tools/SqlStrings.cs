// Stand-in for the Renlarex host: SQL literal helpers of Renlarex.Core.Tools (SqlStrings), only the members called.
using System;
using System.Globalization;

namespace Renlarex.Core.Tools
{
    public static class SqlStrings
    {
        /// <summary>The text as a T-SQL string literal: in single quotes, inner quotes doubled; null gives NULL.</summary>
        public static string ToSqlString(this string value) => value == null ? "NULL" : "'" + value.Replace("'", "''") + "'";

        /// <summary>A quoted T-SQL string literal ('' for a quote); Nothing/DBNull give ''.</summary>
        public static string ToSqlString(object value)
        {
            var s = value == null || value is DBNull ? string.Empty : Convert.ToString(value, CultureInfo.InvariantCulture);
            return "'" + s.Replace("'", "''") + "'";
        }
    }
}
