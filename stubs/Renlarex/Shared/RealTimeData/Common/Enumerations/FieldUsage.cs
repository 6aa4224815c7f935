// Stand-in for the Renlarex host: how a data class is used for a field (Renlarex.Shared.RealTimeData.Common.Enumerations).
namespace Renlarex.Shared.RealTimeData.Common.Enumerations
{
    public enum FieldUsage
    {
        NormalIn = 0
    }
}
