// Stand-in for the Renlarex host type Renlarex.Core.Tools.Info: emptiness checks.
using System;

namespace Renlarex.Core.Tools
{
    public static class Info
    {
        /// <summary>True for Nothing, DBNull and an empty or blank string.</summary>
        public static bool IsNullOrEmpty(object value) => value == null || value is DBNull || (value is string s && s.Trim().Length == 0);
    }
}
