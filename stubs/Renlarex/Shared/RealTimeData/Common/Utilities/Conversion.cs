// Stand-in for the Renlarex host: RealTimeData value conversion (Renlarex.Shared.RealTimeData.Common.Utilities.Conversion).
using Renlarex.Core.Tools;

namespace Renlarex.Shared.RealTimeData.Common.Utilities
{
    public static class Conversion
    {
        public static int ToInt32(object value) => ConversionHelper.ToInt32(value);
    }
}
