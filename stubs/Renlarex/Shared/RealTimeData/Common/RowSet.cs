// Stand-in for the Renlarex host: the rows a RealTimeData business process gets and returns, with the column names.
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class RowSet : List<Row>
    {
        public List<string> Columns { get; set; } = new List<string>();
    }
}
