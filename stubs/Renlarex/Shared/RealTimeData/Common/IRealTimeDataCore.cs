// Stand-in for the Renlarex host: the RealTimeData runtime handed to a service (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public interface IRealTimeDataCore
    {
    }
}
