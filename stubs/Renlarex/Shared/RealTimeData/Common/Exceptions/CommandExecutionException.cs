// Stand-in for the Renlarex host: a data-service command failed (Renlarex.Shared.RealTimeData.Common.Exceptions).
using System;

namespace Renlarex.Shared.RealTimeData.Common.Exceptions
{
    public class CommandExecutionException : Exception
    {
        public CommandExecutionException(string message) : base(message) { }

        public CommandExecutionException(string message, Exception innerException) : base(message, innerException) { }
    }
}
