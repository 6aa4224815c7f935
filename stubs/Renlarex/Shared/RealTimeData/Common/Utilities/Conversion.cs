// Stand-in for the Renlarex host: the RealTimeData conversions (Renlarex.Shared.RealTimeData.Common.Utilities.Conversion),
// callable as Conversion.ToX(value) or as value.ToX() on any object; each does what ConversionHelper does.
using System;
using System.Globalization;
using Renlarex.Core.Tools;

namespace Renlarex.Shared.RealTimeData.Common.Utilities
{
    public static class Conversion
    {
        public static bool ToBoolean(this object value) => ConversionHelper.ToBoolean(value);
        public static byte ToByte(this object value) => ConversionHelper.ToByte(value);
        public static short ToInt16(this object value) => ConversionHelper.ToInt16(value);
        public static int ToInt32(this object value) => ConversionHelper.ToInt32(value);
        public static long ToInt64(this object value) => ConversionHelper.ToInt64(value);
        public static decimal ToDecimal(this object value) => ConversionHelper.ToDecimal(value);
        public static double ToDouble(this object value) => ConversionHelper.ToDouble(value);
        public static DateTime ToDateTime(this object value) => ConversionHelper.ToDateTime(value);
        public static DateTime? ToNullableDateTime(this object value) => ConversionHelper.IsNullValue(value) || value is string s && s.Trim().Length == 0 ? (DateTime?)null : ConversionHelper.ToDateTime(value);
        public static string ToString(object value) => ConversionHelper.ToString(value);
        public static string ToString(object value, bool useCurrentCulture) => ConversionHelper.ToString(value, useCurrentCulture);
        public static short ToDBBoolean(object value) => ConversionHelper.ToDBBoolean(value);

        /// <summary>True for a DateTime or a text that reads as a date.</summary>
        public static bool IsDate(this object value)
        {
            if (value is DateTime) return true;
            var s = value as string;
            return s != null && (DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, out _) || DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out _));
        }
    }
}
