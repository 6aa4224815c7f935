// Stand-in for the Renlarex host: one parent key of a drill-down, its value as text.
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DrilldownKey
    {
        public string Value { get; set; }
    }
}
