// Stand-in for the Renlarex host: the conversion extension methods of Renlarex.Core.Tools on text ("12".ToInt32() ...),
// each doing what ConversionHelper does with the value.
namespace Renlarex.Core.Tools
{
    public static class ConversionExtensions
    {
        public static int ToInt32(this object value) => ConversionHelper.ToInt32(value);
        public static short ToInt16(this object value) => ConversionHelper.ToInt16(value);
        /// <summary>The value as text (null gives an empty string); <paramref name="trim"/> trims it.</summary>
        /// <summary>The value as a number; <paramref name="nullAsZero"/>: null/empty gives 0 (the stand-in always does).</summary>
        /// <summary>Commercial rounding to <paramref name="nks"/> decimals.</summary>
        public static decimal Round(this decimal value, short nks) => System.Math.Round(value, nks, System.MidpointRounding.AwayFromZero);
        public static decimal ToDecimal(this object value, bool nullAsZero) => ConversionHelper.ToDecimal(value);
        public static string ToString(this object value, bool trim) => trim ? ConversionHelper.ToString(value).Trim() : ConversionHelper.ToString(value);
        public static bool ToBoolean(this object value) => ConversionHelper.ToBoolean(value);
        public static int ToInt32(this string value) => ConversionHelper.ToInt32(value);
        public static short ToInt16(this string value) => ConversionHelper.ToInt16(value);
        public static bool ToBoolean(this string value) => ConversionHelper.ToBoolean(value);
        public static decimal ToDecimal(this object value) => ConversionHelper.ToDecimal(value);
        public static short ToDBBoolean(this object value) => ConversionHelper.ToDBBoolean(value);
        public static decimal ToDecimal(this string value) => ConversionHelper.ToDecimal(value);
        public static System.DateTime ToDateTime(this string value) => ConversionHelper.ToDateTime(value);
        public static System.DateTime ToDateTime(this object value) => ConversionHelper.ToDateTime(value);
        /// <summary>The value as text (053 calls the plain form by this name).</summary>
        public static string ToString1(this object value) => ConversionHelper.ToString(value);
        public static byte ToByte(this object value) => ConversionHelper.ToByte(value);
        /// <summary>The enum member of the value's number (077's release modes).</summary>
        public static T ToEnum<T>(this object value) where T : struct => (T)System.Enum.ToObject(typeof(T), ConversionHelper.ToInt32(value));
    }
}
