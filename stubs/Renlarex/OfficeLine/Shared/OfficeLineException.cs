// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.OfficeLineException: an error of the ERP with its
// message number.
using System;

namespace Renlarex.OfficeLine.Shared
{
    public class OfficeLineException : Exception
    {
        public OfficeLineException() { }
        public OfficeLineException(string message) : base(message) { }
        public OfficeLineException(string message, Exception inner) : base(message, inner) { }
        public OfficeLineException(int number, string message) : base(message) { Number = number; }

        public int Number { get; }
    }
}
