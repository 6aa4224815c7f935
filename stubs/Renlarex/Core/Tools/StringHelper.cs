// Stand-in for the Renlarex host type Renlarex.Core.Tools.StringHelper: message texts with placeholders.
using System;

namespace Renlarex.Core.Tools
{
    public static class StringHelper
    {
        /// <summary>string.Format (015 builds its SQL texts with it).</summary>
        public static string Format(string format, params object[] args) => string.Format(format, args);
        public static bool EqualsIgnCase(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        /// <summary>Puts the arguments in for the placeholders {0}, {1}, … and %1, %2, … ($&$ = the first) of the text.</summary>
        public static string ReplaceString(this string text, params object[] args)
        {
            if (text == null) return string.Empty;
            // ReplaceString(text, value, "$n"): the value for the named token
            if (args.Length == 2 && args[1] is string token && token.StartsWith("$", StringComparison.Ordinal)) return text.Replace(token, Convert.ToString(args[0]));
            for (int i = args.Length - 1; i >= 0; i--)
            {
                var a = Convert.ToString(args[i]);
                text = text.Replace("{" + i + "}", a).Replace("%" + (i + 1), a);
                if (i == 0) text = text.Replace("$&$", a); // the host's placeholder of the first argument (019: "… '$&$'")
            }
            return text;
        }

        /// <summary>The same under the name 173 calls (also as an extension of the text).</summary>
        public static string ReplaceParameters(this string text, params object[] args) => ReplaceString(text, args);

        /// <summary>The text in double quotes, quotes inside doubled (a CSV field).</summary>
        public static string FormatDoubleQuoted(string text) => "\"" + (text ?? string.Empty).Replace("\"", "\"\"") + "\"";

        /// <summary>The text without leading and trailing blanks; empty for null.</summary>
        public static string Trim(string text) => (text ?? string.Empty).Trim();
    }
}
