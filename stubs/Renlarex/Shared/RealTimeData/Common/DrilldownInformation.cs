// Stand-in for the Renlarex host: the drill-down a RealTimeData business process is opened from (BusinessProcessBase.Drilldown):
// the keys of the row chosen on the calling screen.
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DrilldownInformation
    {
        public DrilldownKeys Keys { get; } = new DrilldownKeys();
    }
}
