// Stand-in for the Renlarex host: the visibility of an AppDesigner field (Renlarex.Shared.RealTimeData.Common.Enumerations).
namespace Renlarex.Shared.RealTimeData.Common.Enumerations
{
    public enum Visibility
    {
        Always = 0,
        Conditional = 1,
        Never = 2,
        Disabled = 3,
        Visible = Always,
        Hidden = Never,
        // name of the batch analyses (089)
        TotallyHidden = Never
    }
}
