// Stand-in for the Renlarex host: the answer of a data service's Execute (Renlarex.Shared.RealTimeData.Common).
using Renlarex.Core.Data;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataServiceExecuteResponse : DataActionResult<DataContainer>
    {
        public DataServiceExecuteResponse() { }
        public DataServiceExecuteResponse(DataContainer data) { Data = data; }

        /// <summary>The container the answer carries (069 hands an answer on as its container).</summary>
        public static implicit operator DataContainer(DataServiceExecuteResponse response) => response?.Data;

        public static DataServiceExecuteResponse SuccessResponse(DataContainer data) => new DataServiceExecuteResponse { Status = DataActionResultStatus.Ok, Data = data };

        public static DataServiceExecuteResponse ErrorResponse(System.Exception ex)
        {
            var r = new DataServiceExecuteResponse { Status = DataActionResultStatus.Error };
            r.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = ex.Message, StackTrace = ex.StackTrace });
            return r;
        }
    }
}
