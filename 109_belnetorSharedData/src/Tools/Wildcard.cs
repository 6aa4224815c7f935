using System.Text.RegularExpressions;

namespace belnetor.Shared.Tools
{
    /// <summary>
    /// A pattern with * (any characters) and ? (one character) as a Regex (belnetor.Extensions.Data.Wildcard).
    /// </summary>
    public class Wildcard : belnetor.Extensions.Data.Wildcard
    {
        public Wildcard(string pattern) : base(pattern) { }

        public Wildcard(string pattern, RegexOptions options) : base(pattern, options) { }
    }
}
