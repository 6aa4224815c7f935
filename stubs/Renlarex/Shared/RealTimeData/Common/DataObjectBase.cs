// Stand-in for the Renlarex host: the metadata object a data service prepares (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataObjectBase
    {
        public string Name { get; set; }
    }
}
