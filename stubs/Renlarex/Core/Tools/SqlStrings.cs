// Stand-in for the Renlarex host: SQL literal helpers of Renlarex.Core.Tools (SqlStrings), only the members called.
namespace Renlarex.Core.Tools
{
    public static class SqlStrings
    {
        /// <summary>The text as a T-SQL string literal: in single quotes, inner quotes doubled; null gives NULL.</summary>
        public static string ToSqlString(this string value) => value == null ? "NULL" : "'" + value.Replace("'", "''") + "'";
    }
}
