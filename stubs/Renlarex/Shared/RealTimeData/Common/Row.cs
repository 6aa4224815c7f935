// Stand-in for the Renlarex host: one row of a RealTimeData row set (Renlarex.Shared.RealTimeData.Common): named values;
// a data container (063 fills rows of child row sets as containers), its values are the container's fields.
using System;
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class Row : Renlarex.Core.Data.DataContainer
    {
        public IEnumerable<KeyValuePair<string, object>> Values => FieldEntries;
        /// <summary>The column names of the row set the row belongs to.</summary>
        public List<string> Columns { get; set; } = new List<string>();

        public override string ToString() => string.Join(", ", System.Linq.Enumerable.Select(Values, kv => kv.Key + "=" + kv.Value));
    }
}
