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
        public string PrimaryKeyField4 { get; set; }
        public string PrimaryKeyField5 { get; set; }
        /// <summary>The structures of the detail rows (097).</summary>
        public List<DataStructure> DetailDataStructures { get; set; } = new List<DataStructure>();
        public List<DataStructureField> Fields { get; set; } = new List<DataStructureField>();
    }
}
