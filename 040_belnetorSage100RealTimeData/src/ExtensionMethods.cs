/*
 * Converts one enum value into another enum type by matching its name, ignoring case.
 */
using System;

namespace belnetor.Sage100.RealTimeData
{
    public static class ExtensionMethods
    {
        public static TEnum ConvertEnum<TEnum>(this Enum source)
        {
            return (TEnum)Enum.Parse(typeof(TEnum), source.ToString(), true);
        }
    }
}
