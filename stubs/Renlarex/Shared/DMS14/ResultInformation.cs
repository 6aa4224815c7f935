// Stand-in for the Renlarex host: the result of a DMS call (Renlarex.Shared.DMS14.ResultInformation).
using System;

namespace Renlarex.Shared.DMS14
{
    public class ResultInformation
    {
        public enum Code
        {
            OK = 0,
            CodeSuccess = OK,
            WARNING = 1,
            FAIL = 2,
            ERROR = 3,
            EXCEPTION = 4
        }

        public Code ResultCode { get; set; }
        public int WarningCodeValue { get; set; }
        public int FailureCode { get; set; }
        public string FailureDescription { get; set; }
        public Exception Exception { get; set; }
        public ArchiveDocument ResultDocument { get; set; }

        public string GetFailureDescription() => FailureDescription ?? Exception?.Message ?? "";

        internal static ResultInformation Success(ArchiveDocument document = null) => new ResultInformation { ResultCode = Code.OK, ResultDocument = document };

        internal static ResultInformation Failure(Code code, string description, Exception ex = null)
            => new ResultInformation { ResultCode = code, FailureCode = (int)code, FailureDescription = description, Exception = ex };
    }
}
