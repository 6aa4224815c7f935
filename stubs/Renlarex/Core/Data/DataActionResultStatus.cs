// Stand-in for the Renlarex host: the outcome of a RealTimeData data action (Renlarex.Core.Data).
namespace Renlarex.Core.Data
{
    public enum DataActionResultStatus
    {
        Ok = 0,
        Error = 1,
        Concurrency = 2,
        // done, with warnings or notes for the user (069)
        OkWarning = 3,
        // names of the RENROZO macros (098)
        Success = Ok,
        Failure = Error,
        // name of the batch analyses (089)
        OK = Ok,
        // the data were refused by a validation (097)
        UnprocessableEntity = 4
    }
}
