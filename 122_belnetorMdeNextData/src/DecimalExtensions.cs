/*
 * Parses user-typed quantities into decimals under the current culture. Both methods first turn
 * either separator character into the culture's decimal separator. Both return null on blank or
 * unparsable input. ToMdeDecimal additionally keeps only the last separator as the decimal point.
 */
using System.Globalization;

namespace belnetor.Mde.Next.Data
{
    public static class DecimalExtensions
    {
        /// <summary>
        /// With a comma culture, "1.234,5" first becomes "1,234,5". All commas before the last one
        /// are then removed, giving "1234,5", which parses to 1234.5. With a point culture, "1,5"
        /// becomes "1.5".
        /// </summary>
        public static decimal? ToMdeDecimal(this string menge)
        {
            if (string.IsNullOrWhiteSpace(menge))
                return null;

            var ds = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            if (ds == ".")
                menge = menge.Replace(",", ".");
            if (ds == ",")
                menge = menge.Replace(".", ",");

            var li = menge.LastIndexOf(ds);
            if (li > -1)
                menge = menge.Substring(0, li).Replace(ds, "") + ds + menge.Substring(li + 1);

            if (!decimal.TryParse(menge, NumberStyles.Number, CultureInfo.CurrentCulture, out var d))
                return null;

            return d;
        }

        /// <summary>
        /// Unlike ToMdeDecimal, repeated separators are left in place. With a comma culture,
        /// "1.234,5" becomes "1,234,5", which TryParse rejects, so the result is null. A single
        /// separator such as "2.5" still parses to 2.5.
        /// </summary>
        public static decimal? FormatMengeCurrentCulture(this string menge)
        {
            var ds = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            if (string.IsNullOrWhiteSpace(menge))
                return null;

            if (ds == ".")
                menge = menge.Replace(",", ".");
            if (ds == ",")
                menge = menge.Replace(".", ",");

            if (!decimal.TryParse(menge , NumberStyles.Number, CultureInfo.CurrentCulture, out var d))
                return null;

            return d;
        }
    }
}
