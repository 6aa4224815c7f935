// Stand-in for the Renlarex host: the result of a RealTimeData data action (Renlarex.Core.Data): status, messages
// and, in the generic form, the data.
using System.Collections.Generic;

namespace Renlarex.Core.Data
{
    public class DataActionResult
    {
        public DataActionResultStatus Status { get; set; }
        public List<DataActionResultMessage> Messages { get; set; } = new List<DataActionResultMessage>();
    }

    public class DataActionResult<T> : DataActionResult
    {
        public T Data { get; set; }
    }
}
