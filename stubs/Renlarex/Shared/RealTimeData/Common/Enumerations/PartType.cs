// Stand-in for the Renlarex host enum Renlarex.Shared.RealTimeData.Common.Enumerations.PartType: the kind of a screen part.
namespace Renlarex.Shared.RealTimeData.Common.Enumerations
{
    public enum PartType
    {
        List = 0,
        FormView = 1,
        Package = 2
    }
}
