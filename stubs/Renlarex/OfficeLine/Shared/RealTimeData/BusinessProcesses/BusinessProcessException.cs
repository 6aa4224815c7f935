// Stand-in for the Renlarex host: the error a business process reports in its result.
using System;

namespace Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses
{
    public class BusinessProcessException : Exception
    {
        public BusinessProcessException(string message, Exception inner) : base(message, inner) { }
    }
}
