// Stand-in for the Renlarex host: the conversions of macro variable values (Renlarex.Core.Tools), as
// the label screens (063) call them on a variable's text: empty or unreadable text gives 0 / false.

namespace Renlarex.Core.Tools
{
    public static class ValueExtensions
    {
        public static int AsInt32(this string value) => ConversionHelper.ToInt32(value);
        public static short AsShort(this string value) => ConversionHelper.ToInt16(value);
        public static bool AsBoolean(this string value) => ConversionHelper.ToBoolean(value);
        public static string AsString(this string value) => value ?? string.Empty;
        public static string AsString(this int value) => value.ToString(System.Globalization.CultureInfo.InvariantCulture);
    }
}
