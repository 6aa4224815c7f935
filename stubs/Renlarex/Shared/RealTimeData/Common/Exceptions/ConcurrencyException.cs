// Stand-in for the Renlarex host: the record was changed by someone else since the client read it
// (Renlarex.Shared.RealTimeData.Common.Exceptions).
using System;

namespace Renlarex.Shared.RealTimeData.Common.Exceptions
{
    public class ConcurrencyException : Exception
    {
        public ConcurrencyException() : base("Der Datensatz wurde zwischenzeitlich geändert.") { }

        public ConcurrencyException(string message) : base(message) { }
    }
}
