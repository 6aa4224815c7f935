// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess.DetailPartReference:
// one detail panel of a screen part, named by its key, and whether it is shown.
namespace Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess
{
    public class DetailPartReference
    {
        public string KeyValue { get; set; }
        public bool IsVisible { get; set; } = true;
    }
}
