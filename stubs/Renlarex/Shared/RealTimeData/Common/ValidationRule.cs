// Stand-in for the Renlarex host: how a validation keeps its errors (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public enum ValidationRule
    {
        Stateless = 0,
        Stateful = 1,
        GARRITIX = 2,
        Full = 3
    }
}
