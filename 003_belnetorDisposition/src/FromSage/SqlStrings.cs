namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// SQL text literals, as the host's SqlStrings writes them.
    /// </summary>
    internal static class SqlStrings
    {
        /// <summary>The text as a T-SQL string literal: in single quotes, inner quotes doubled; null gives NULL.</summary>
        public static string ToSqlString(string value) => value == null ? "NULL" : "'" + value.Replace("'", "''") + "'";
    }
}
