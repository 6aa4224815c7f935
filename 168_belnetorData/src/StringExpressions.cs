using Dapper;
using System;

namespace belnetor.Data
{
    /// <summary>
    /// Sql Expression Syntax
    /// </summary>
    public static class StringExpressions
    {
        /// <summary>
        /// Sql encoding with single quotes
        /// </summary>
        public static string ToSqlString(this string s)
        {
            // Null passes through unchanged, so callers building SQL text must handle null
            // themselves.
            if (s == null)
                return s;
            // Doubling single quotes lets the value sit inside a literal. For example, O'Neil
            // becomes 'O''Neil'.
            return "'" + s.Replace("'", "''") + "'";
        }
        /// <summary>
        /// Dapper string encoding
        /// </summary>
        public static DbString ToDbString(this string s) 
        {
            // Blank strings get Length 0. Otherwise the length matches the value, which gives a
            // separate parameter size for each distinct length.
            if (string.IsNullOrWhiteSpace(s))
                return new DbString() { Value = s, IsFixedLength = false, IsAnsi = true, Length = 0 }; 
            // IsAnsi sends varchar, so characters outside the database code page may be lost.
            return new DbString() { Value = s, IsFixedLength = false, IsAnsi = true, Length = s.Length }; 
        }

    }
}
