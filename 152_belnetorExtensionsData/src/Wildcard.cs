/*
 * A Regex built from a wildcard pattern in which * matches any run of characters and ? exactly
 * one, anchored at both ends.
 */
using System;
using System.Text.RegularExpressions;

namespace belnetor.Extensions.Data
{
    public class Wildcard : Regex
    {
        public Wildcard(string pattern)
                : base(WildcardToRegex(pattern))
        {
        }
        public Wildcard(string pattern, RegexOptions options)
                : base(WildcardToRegex(pattern), options)
        {
        }
        public static string WildcardToRegex(string pattern)
        {
            // Escape turns * and ? into \* and \?, which are then replaced, and every other
            // character stays literal, so "a*.txt" becomes "^a.*\.txt$".
            return "^" + Regex.Escape(pattern).
                             Replace("\\*", ".*").
                             Replace("\\?", ".") + "$";

        }
    }
}
