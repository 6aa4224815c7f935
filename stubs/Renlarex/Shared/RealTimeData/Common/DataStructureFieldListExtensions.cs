// Stand-in for the Renlarex host: lookup of a field of a data structure by name (Renlarex.Shared.RealTimeData.Common;
// DataStructure.Fields.TryGetItem), null when there is none.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Renlarex.Shared.RealTimeData.Common
{
    public static class DataStructureFieldListExtensions
    {
        public static DataStructureField TryGetItem(this IEnumerable<DataStructureField> fields, string name)
            => fields?.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
    }
}
