// Stand-in for the Renlarex host type Renlarex.Core.Tools.SqlStrings: SQL literals.
using System;
using System.Globalization;

namespace Renlarex.Core.Tools
{
    public static class SqlStrings
    {
        /// <summary>A quoted T-SQL string literal ('' for a quote); Nothing/DBNull give ''.</summary>
        public static string ToSqlString(this string value) => ToSqlString((object)value);

        public static string ToSqlString(object value)
        {
            var s = value == null || value is DBNull ? string.Empty : Convert.ToString(value, CultureInfo.InvariantCulture);
            return "'" + s.Replace("'", "''") + "'";
        }

        /// <summary>The clause joined with AND to a further condition (bracketed when asked); either part alone when the other is empty.</summary>
        public static string ClauseAnd(this string clause, string condition, bool bracket = false)
        {
            if (string.IsNullOrWhiteSpace(condition)) return clause ?? string.Empty;
            var add = bracket ? "(" + condition + ")" : condition;
            return string.IsNullOrWhiteSpace(clause) ? add : clause + " AND " + add;
        }
    }
}
