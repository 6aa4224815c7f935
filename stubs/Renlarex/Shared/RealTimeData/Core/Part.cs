// Stand-in for the Renlarex host: a screen part (list, form view, package) of the AppDesigner metadata
// (Renlarex.Shared.RealTimeData.Core), a row of USysRtdParts.
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace Renlarex.Shared.RealTimeData.Core
{
    public class Part
    {
        public string Name { get; set; }
        public string FullName { get; set; }
        public PartType PartType { get; set; }
        public string Title { get; set; }
        public string KeyValue { get; set; }
        public string PartnerId { get; set; }
        public string PackageId { get; set; }
    }
}
