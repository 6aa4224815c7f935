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
            string str = date.ToString();

            // Stamps from years 2000 to 2009 drop below 15 digits and come back as MinValue, as
            // does any other length.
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
