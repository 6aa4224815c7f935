/*
 * Turns values into SQL literal text: a string becomes single-quoted with inner quotes doubled, so
 * O'Neil gives 'O''Neil'. A date becomes yyyy-MM-dd, and null or an empty string gives null.
 */
using System;
using System.Collections.Generic;

namespace belnetor.Shared.Data
{
    public static class SqlFunctions
    {
        public static string StringToSql(string value)
        {
            return !string.IsNullOrEmpty(value) ? "'" + value.Replace("'", "''") + "'" : "null";
        }

        public static string DateToSql(DateTime? value)
        {
            return value.HasValue ? value.GetValueOrDefault().ToString("yyyy-MM-dd") : "null";
        }
    }
}
