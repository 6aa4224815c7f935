// Stand-in for the Renlarex host: SQL text literals (Renlarex.Core.Tools.SqlStrings).
using System;

namespace Renlarex.Core.Tools
{
    public static class SqlStrings
    {
        /// <summary>The value as a T-SQL string literal: quoted, inner quotes doubled; Nothing gives ''.</summary>
        public static string ToSqlString(this string value) => "'" + (value ?? string.Empty).Replace("'", "''") + "'";
    }
}
