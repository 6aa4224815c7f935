// Stand-in for the Renlarex host: the string extension methods of Renlarex.Core.Tools (Left/Right as in VB).
using System;

namespace Renlarex.Core.Tools
{
    public static class StringExtensions
    {
        /// <summary>The last <paramref name="length"/> characters (all of a shorter text; "" for null).</summary>
        public static string Right(this string value, int length)
        {
            if (string.IsNullOrEmpty(value)) return string.Empty;
            return value.Length <= length ? value : value.Substring(value.Length - Math.Max(0, length));
        }

        /// <summary>The first <paramref name="length"/> characters (all of a shorter text; "" for null).</summary>
        public static string Left(this string value, int length)
        {
            if (string.IsNullOrEmpty(value)) return string.Empty;
            return value.Length <= length ? value : value.Substring(0, Math.Max(0, length));
        }
    }
}
