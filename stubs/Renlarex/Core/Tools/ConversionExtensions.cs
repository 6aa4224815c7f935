// Stand-in for the Renlarex host: the conversion extension methods of Renlarex.Core.Tools on text ("12".ToInt32() ...),
// each doing what ConversionHelper does with the value.
namespace Renlarex.Core.Tools
{
    public static class ConversionExtensions
    {
        public static int ToInt32(this object value) => ConversionHelper.ToInt32(value);
        public static short ToInt16(this object value) => ConversionHelper.ToInt16(value);
        public static bool ToBoolean(this object value) => ConversionHelper.ToBoolean(value);
        public static int ToInt32(this string value) => ConversionHelper.ToInt32(value);
        public static short ToInt16(this string value) => ConversionHelper.ToInt16(value);
        public static bool ToBoolean(this string value) => ConversionHelper.ToBoolean(value);
        public static decimal ToDecimal(this string value) => ConversionHelper.ToDecimal(value);
        public static decimal ToDecimal(this object value) => ConversionHelper.ToDecimal(value);
        public static System.DateTime ToDateTime(this string value) => ConversionHelper.ToDateTime(value);
    }
}
