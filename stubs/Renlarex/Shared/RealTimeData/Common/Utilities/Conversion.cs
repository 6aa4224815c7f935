// Stand-in for the Renlarex host: the RealTimeData conversions (Renlarex.Shared.RealTimeData.Common.Utilities.Conversion),
// callable as Conversion.ToX(value) or as value.ToX() on any value; each does what ConversionHelper does. The extension
// methods are generic, so where a file also imports Renlarex.Core.Tools its (non-generic) ones are taken, not both.
using System;
using System.Globalization;
using Renlarex.Core.Tools;

namespace Renlarex.Shared.RealTimeData.Common.Utilities
{
    public static class Conversion
    {
        public static bool ToBoolean<T>(this T value) => ConversionHelper.ToBoolean(value);
        public static byte ToByte<T>(this T value) => ConversionHelper.ToByte(value);
        public static short ToInt16<T>(this T value) => ConversionHelper.ToInt16(value);
        public static int ToInt32<T>(this T value) => ConversionHelper.ToInt32(value);
        public static long ToInt64<T>(this T value) => ConversionHelper.ToInt64(value);
        public static decimal ToDecimal<T>(this T value) => ConversionHelper.ToDecimal(value);
        public static double ToDouble<T>(this T value) => ConversionHelper.ToDouble(value);
        public static DateTime ToDateTime<T>(this T value) => ConversionHelper.ToDateTime(value);
        public static DateTime? ToNullableDateTime<T>(this T value) => ConversionHelper.IsNullValue(value) || value is string s && s.Trim().Length == 0 ? (DateTime?)null : ConversionHelper.ToDateTime(value);
        // the form of the RENROZO batches (086), with the culture flag of ToString
        public static DateTime? ToNullableDateTime<T>(this T value, bool useCurrentCulture) => ToNullableDateTime(value);
        // the forms of 053 and the label screens (063) with the culture flag (the stand-in reads either culture)
        public static decimal ToDecimal<T>(this T value, bool useCurrentCulture) => ConversionHelper.ToDecimal(value);
        // a date the data services send as text in the German form (dd.MM.yyyy, 047) is read as such
        public static DateTime ToDateTime<T>(this T value, bool useCurrentCulture) =>
            value is string s && DateTime.TryParseExact(s.Trim(), "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : ConversionHelper.ToDateTime(value);
        public static string ToString(object value) => ConversionHelper.ToString(value);
        public static string ToString(object value, bool useCurrentCulture) => ConversionHelper.ToString(value, useCurrentCulture);
        // the form of the batch analyses (089) with the value's RealTimeData type (text either way)
        public static string ToString(object value, bool useCurrentCulture, Enumerations.DataTypeSimple dataType) => ConversionHelper.ToString(value, useCurrentCulture);
        // the form the quick-entry data service (047) calls on a container value: as Renlarex.Core.Tools' ToString(trim)
        public static string ToString<T>(this T value, bool trim) => Renlarex.Core.Tools.ConversionExtensions.ToString(value, trim);
        public static short ToDBBoolean(object value) => ConversionHelper.ToDBBoolean(value);

        /// <summary>True for a DateTime or a text that reads as a date.</summary>
        public static bool IsDate<T>(this T value)
        {
            if (value is DateTime) return true;
            var s = value as string;
            return s != null && (DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, out _) || DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out _));
        }
        // the form of 097: whether a value is null or DBNull
        public static bool IsNullValue<T>(this T value) => ConversionHelper.IsNullValue(value);
    }
}
