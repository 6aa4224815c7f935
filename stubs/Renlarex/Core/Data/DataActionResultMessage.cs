// Stand-in for the Renlarex host: a message of a RealTimeData data action (Renlarex.Core.Data), with its severity.
namespace Renlarex.Core.Data
{
    public class DataActionResultMessage
    {
        public DataActionResultMessageSeverity Severity { get; set; }
        public string Message { get; set; }
        public string MessageCode { get; set; }
        public string Detail { get; set; }
        public string StackTrace { get; set; }
    }

    public enum DataActionResultMessageSeverity
    {
        Info = 0,
        Warning = 1,
        Error = 2,
        // names of the conditions' RealTimeData (069) and the RENROZO macros (098)
        Information = Info,
        Informational = Info,
        // name of the batch analyses (089): an error that left the operation undone
        OperationNotCompletedError = Error
    }
}
