// Stand-in for the Renlarex host type Renlarex.Core.Tools.Info: emptiness checks.
using System;
using System.Collections;

namespace Renlarex.Core.Tools
{
    public static class Info
    {
        /// <summary>True for Nothing, DBNull, an empty or blank string, a number 0 (an unset id or quantity), an unset date
        /// (DateTime.MinValue) or an empty collection.</summary>
        public static bool IsNullOrEmpty(object value)
        {
            if (value == null || value is DBNull) return true;
            if (value is string s) return s.Trim().Length == 0;
            if (value is short || value is int || value is long || value is byte || value is decimal || value is double || value is float)
                return Convert.ToDouble(value) == 0;
            if (value is DateTime d) return d == DateTime.MinValue;
            if (value is ICollection c) return c.Count == 0;
            return false;
        }
    }
}
