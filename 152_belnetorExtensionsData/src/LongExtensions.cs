using System;
using System.Globalization;

namespace belnetor.Extensions.Data
{
    public static class LongExtensions
    {
        public static DateTime ToDateTime(this long date)
        {
            // Stamps from years ending 00 to 09 have a leading zero dropped and only 14 digits, so
            // they come back as MinValue.
            if (date.ToString().Length != 15)
                return DateTime.MinValue;

            if (DateTime.TryParseExact(date.ToString(), "yyMMddHHmmssfff", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime result))
                return result;

            return DateTime.MinValue;
        }
    }
}
