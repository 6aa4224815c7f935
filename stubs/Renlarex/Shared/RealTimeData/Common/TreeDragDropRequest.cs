// Stand-in for the Renlarex host: what the host hands a tree drag and drop service (Renlarex.Shared.RealTimeData.Common):
// the dragged rows, the row under the cursor and the kind of drag.
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Common
{
    public enum DragDropType
    {
        Move = 0,
        Copy = 1
    }

    public class TreeDragDropRequest
    {
        public List<Row> SourceRows { get; set; }
        public Row TargetRow { get; set; }
        public DragDropType DragDropType { get; set; }
    }
}
