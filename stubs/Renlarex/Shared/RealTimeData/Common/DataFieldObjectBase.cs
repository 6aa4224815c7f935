// Stand-in for the Renlarex host: the base of a field of a RealTimeData data structure (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public abstract class DataFieldObjectBase
    {
    }
}
