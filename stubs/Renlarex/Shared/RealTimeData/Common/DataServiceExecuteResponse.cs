// Stand-in for the Renlarex host: the answer of a data service's Execute (Renlarex.Shared.RealTimeData.Common).
using Renlarex.Core.Data;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataServiceExecuteResponse : DataActionResult<DataContainer>
    {
    }
}
