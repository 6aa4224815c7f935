// Stand-in for the Renlarex host type Renlarex.Core.Tools.Info: the host's "has no value" test.
using System;

namespace Renlarex.Core.Tools
{
    public static class Info
    {
        /// <summary>True for null, DBNull, an empty text and an unset date (DateTime.MinValue).</summary>
        public static bool IsNullOrEmpty(object value)
        {
            if (value == null || value is DBNull) return true;
            if (value is string s) return s.Length == 0;
            if (value is DateTime d) return d == DateTime.MinValue;
            return false;
        }
    }
}
