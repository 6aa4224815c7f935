// Stand-in for the Renlarex host: the metadata of an AppDesigner edit part (Renlarex.Shared.RealTimeData.Common):
// its fields with visibility and disabled flag.
using System.Collections.Generic;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataEditPart
    {
        public string Name { get; set; }
        public List<DataEditPartField> Fields { get; set; } = new List<DataEditPartField>();
    }

    public class DataEditPartField
    {
        public string Name { get; set; }
        public Visibility Visibility { get; set; }
        public bool IsDisabled { get; set; }
    }
}
