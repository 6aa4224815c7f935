// Stand-in for the Renlarex host: the result of a RealTimeData business process: rows, total line and error.
using System;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.Shared.RealTimeData.Core
{
    public class BusinessProcessResult : RowSet
    {
        public Row TotalLine { get; set; }
        public Exception Error { get; set; }
        public string ErrorMessage { get; set; }
    }
}
