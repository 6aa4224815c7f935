// Stand-in for the Renlarex host type Renlarex.Core.Tools.Expression: the parts of a delimited string
// ("Lager;1;2;3"), counted from 1.
using System;

namespace Renlarex.Core.Tools
{
    public static class Expression
    {
        /// <summary>Part <paramref name="position"/> (from 1) of the text split at <paramref name="delimiter"/>; "" when there is none.</summary>
        public static string Parse(string expression, int position, string delimiter = ";")
        {
            if (string.IsNullOrEmpty(expression) || position < 1) return string.Empty;
            var parts = expression.Split(new[] { delimiter }, StringSplitOptions.None);
            return position <= parts.Length ? parts[position - 1] : string.Empty;
        }

        /// <summary>The number of parts of the text split at <paramref name="delimiter"/> (0 for an empty text).</summary>
        public static short Count(string expression, string delimiter = ";")
            => (short)(string.IsNullOrEmpty(expression) ? 0 : expression.Split(new[] { delimiter }, StringSplitOptions.None).Length);
    }
}
