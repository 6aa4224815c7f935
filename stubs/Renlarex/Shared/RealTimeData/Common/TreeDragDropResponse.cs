// Stand-in for the Renlarex host: a tree drag and drop service's answer (Renlarex.Shared.RealTimeData.Common).
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class TreeDragDropResponse
    {
        public bool Success { get; set; }
        public string Error { get; set; }
        public List<Row> SourceRows { get; set; }
        public Row TargetRow { get; set; }
    }
}
