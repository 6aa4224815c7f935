using System;
using System.Globalization;

namespace belnetor.Extensions.Data
{
    public static class LongExtensions
    {
        public static DateTime ToDateTime(this long date)
        {
            // Stamps from years ending 00 to 09 have leading zeros dropped and fewer digits, so
            // they are padded back to 15 digits before parsing.
            var text = date.ToString().PadLeft(15, '0');
            if (text.Length != 15)
                return DateTime.MinValue;

            if (DateTime.TryParseExact(text, "yyMMddHHmmssfff", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime result))
                return result;

            return DateTime.MinValue;
        }
    }
}
