// Stand-in for the Renlarex host: the result of a RealTimeData data action (Renlarex.Core.Data): status, messages
// and, in the generic form, the data.
using System.Collections.Generic;

namespace Renlarex.Core.Data
{
    public class DataActionResult
    {
        public DataActionResultStatus Status { get; set; }
        public DataActionResultMessages Messages { get; set; } = new DataActionResultMessages();

        public static DataActionResult<T> Succeeded<T>(T data) => new DataActionResult<T> { Status = DataActionResultStatus.Ok, Data = data };

        public static DataActionResult Succeeded() => new DataActionResult { Status = DataActionResultStatus.Ok };

        /// <summary>The record was changed by someone else: the current state goes back with the result.</summary>
        public static DataActionResult<T> Concurrency<T>(T data) => new DataActionResult<T> { Status = DataActionResultStatus.Concurrency, Data = data };

        /// <summary>The record was not found (063).</summary>
        public static DataActionResult<T> NotFound<T>() => DataActionResult<T>.NotFound();

        // the form of the batch analyses (089): message and exception
        public static DataActionResult<T> ServerError<T>(string message, System.Exception ex) => DataActionResult<T>.ServerError(message, ex);

        public static DataActionResult<T> ServerError<T>(System.Exception ex)
        {
            var r = new DataActionResult<T> { Status = DataActionResultStatus.Error };
            r.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = ex.Message, StackTrace = ex.StackTrace });
            return r;
        }

        /// <summary>The data were refused by a validation (097): the message, the field it names and its code.</summary>
        public static DataActionResult<T> ValidationFailed<T>(string message, string detail, string messageCode)
        {
            var r = new DataActionResult<T> { Status = DataActionResultStatus.UnprocessableEntity };
            r.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = message, Detail = detail, MessageCode = messageCode });
            return r;
        }
    }

    public class DataActionResult<T> : DataActionResult
    {
        public T Data { get; set; }

        // the form of the batch analyses (089): DataActionResult<DataContainer>.Succeeded(container)
        public static DataActionResult<T> Succeeded(T data) => new DataActionResult<T> { Status = DataActionResultStatus.Ok, Data = data };

        /// <summary>The record was not found (069).</summary>
        public static DataActionResult<T> NotFound()
        {
            var r = new DataActionResult<T> { Status = DataActionResultStatus.Error };
            r.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = "Not found.", MessageCode = "NOTFOUND" });
            return r;
        }

        public static DataActionResult<T> ServerError(string message, System.Exception ex)
        {
            var r = new DataActionResult<T> { Status = DataActionResultStatus.Error };
            r.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = message, StackTrace = ex?.StackTrace });
            return r;
        }
    }
}
