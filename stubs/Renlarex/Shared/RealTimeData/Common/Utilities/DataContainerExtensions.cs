// Stand-in for the Renlarex host: the value and DataContainer extensions of Renlarex.Shared.RealTimeData.Common.Utilities
// that the RENROZO batch containers (087) call: dto.GetNullableInt32("X"), dto["X"].SafeConvertToString(), n.To<TEnum>().
// A missing field, a null value or an empty text give null, as belnetor's DataContainerTools (040) reads them.
using System;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;

namespace Renlarex.Shared.RealTimeData.Common.Utilities
{
    public static class DataContainerExtensions
    {
        public static string SafeConvertToString(this object value) => ConversionHelper.ToString(value);

        public static T To<T>(this object value) =>
            typeof(T).IsEnum ? (T)Enum.ToObject(typeof(T), value) : (T)Convert.ChangeType(value, typeof(T));

        private static bool IsEmpty(DataContainer dc, string name, out object value) =>
            !dc.TryGetValue(name, out value) || value == null || value is DBNull || ConversionHelper.ToString(value).Length == 0;

        public static bool? GetNullableBool(this DataContainer dc, string name) => IsEmpty(dc, name, out var v) ? (bool?)null : ConversionHelper.ToBoolean(v);
        public static short? GetNullableInt16(this DataContainer dc, string name) => IsEmpty(dc, name, out var v) ? (short?)null : ConversionHelper.ToInt16(v);
        public static int? GetNullableInt32(this DataContainer dc, string name) => IsEmpty(dc, name, out var v) ? (int?)null : ConversionHelper.ToInt32(v);
        public static decimal? GetNullableDecimal(this DataContainer dc, string name) => IsEmpty(dc, name, out var v) ? (decimal?)null : ConversionHelper.ToDecimal(v);
    }
}
