// Stand-in for the Renlarex host: the call of a data service method (Renlarex.Shared.RealTimeData.Common): method
// name, the container sent and the named parameters.
using Renlarex.Core.Data;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataServiceExecuteRequest : DataActionRequest<DataContainer>
    {
        public string MethodName { get; set; }
    }
}
