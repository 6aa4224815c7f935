// Stand-in for the Renlarex host: a field of a RealTimeData data structure (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataStructureField : DataFieldObjectBase
    {
        public string Name { get; set; }
        public bool IsReadOnly { get; set; }
    }
}
