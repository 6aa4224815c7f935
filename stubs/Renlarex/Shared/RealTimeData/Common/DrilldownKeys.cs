// Stand-in for the Renlarex host: the parent keys 1…6 of a drill-down (DrilldownInformation.Keys); a key not handed over is null.
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DrilldownKeys
    {
        public DrilldownKey ParentKey1 { get; set; }
        public DrilldownKey ParentKey2 { get; set; }
        public DrilldownKey ParentKey3 { get; set; }
        public DrilldownKey ParentKey4 { get; set; }
        public DrilldownKey ParentKey5 { get; set; }
        public DrilldownKey ParentKey6 { get; set; }
    }
}
