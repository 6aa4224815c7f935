// Stand-in for the Renlarex host: the metadata of a RealTimeData data structure (Renlarex.Shared.RealTimeData.Common):
// its fields, each with name and read-only flag.
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataStructure : DataObjectBase
    {
        public string PrimaryKeyField1 { get; set; }
        public string PrimaryKeyField2 { get; set; }
        public string PrimaryKeyField3 { get; set; }
        public List<DataStructureField> Fields { get; set; } = new List<DataStructureField>();
    }
}
