using System;
using System.Globalization;

namespace belnetor.Data
{
    public static class LongExtensions
    {
        /// <summary>
        /// Creates a date from long timestamp yyMMddHHmmssfff
        /// </summary>
        /// <param name="date">the long timestamp</param>
        /// <returns>date or min value if timestamp is invalid</returns>
        public static DateTime ToDateTime(this long date)
        {
            string str = date.ToString("D15");

            // Stamps from years 2000 to 2009 lose leading zeros in the long, so the string is padded
            // back to 15 digits; any other length comes back as MinValue.
            if (str.Length != 15) return DateTime.MinValue;

            // A two-digit year is mapped to a century by the invariant calendar's two-digit-year
            // rule.
            if (DateTime.TryParseExact(str, "yyMMddHHmmssfff", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime dt))
            {
                return dt;
            }
            else
            {
                return DateTime.MinValue;
            }
        }
    }
}
