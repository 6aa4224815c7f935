// Stand-in for the Renlarex host: the string extension methods of Renlarex.Core.Tools (Left/Right as in VB, Base64 of the
// UTF-8 text, Contains of a text list with a comparison).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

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

        /// <summary>Null for a null, empty or blank text, else the text (089).</summary>
        public static string AsNullIfEmptyOrWhiteSpace(this string value) => string.IsNullOrWhiteSpace(value) ? null : value;

        public static string Base64Encode(this string value) => Convert.ToBase64String(Encoding.UTF8.GetBytes(value));

        public static string Base64Decode(this string value) => Encoding.UTF8.GetString(Convert.FromBase64String(value));

        public static bool Contains(this IEnumerable<string> values, string value, StringComparison comparison) =>
            values != null && values.Any(v => string.Equals(v, value, comparison));

        /// <summary>Every occurrence of <paramref name="oldValue"/> replaced by <paramref name="newValue"/> (unchanged for an empty old value).
        /// The replacement comes first, the text to find second, as every caller has it (placeholders "$QUERY$", "[Charge]",
        /// "$&amp;$" filled, prefixes removed with "").</summary>
        public static string CustomReplace(this string value, string newValue, string oldValue)
        {
            if (string.IsNullOrEmpty(value) || string.IsNullOrEmpty(oldValue)) return value;
            return value.Replace(oldValue, newValue ?? string.Empty);
        }

        /// <summary>True for null, "" and blanks only.</summary>
        public static bool IsEmpty(this string value) => string.IsNullOrWhiteSpace(value);

        public static bool IsNullOrEmpty(this string value) => string.IsNullOrEmpty(value);
        /// <summary>The text without leading and trailing white space and ASCII NUL characters ("" for null).</summary>
        public static string TrimWhiteSpaceAndAsciiNull(this string value) => (value ?? string.Empty).Trim().Trim('\0').Trim();

        /// <summary>The text without one pair of enclosing quotes ('...' or "..."), a doubled quote inside made single; null stays null.</summary>
        public static string FormatUnQuoted(this string value)
        {
            if (value == null) return null;
            var t = value.Trim();
            if (t.Length >= 2 && (t[0] == '\'' || t[0] == '"') && t[t.Length - 1] == t[0])
                return t.Substring(1, t.Length - 2).Replace(new string(t[0], 2), t[0].ToString());
            return value;
        }
    }
}
