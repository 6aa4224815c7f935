// Stand-in for the Renlarex host: the exception the Office Line engines throw, with a message number (Renlarex.OfficeLine.Shared.OfficeLineException).
using System;

namespace Renlarex.OfficeLine.Shared
{
    public class OfficeLineException : Exception
    {
        public OfficeLineException(string message) : base(message) { }
        public OfficeLineException(int number, string message) : base(message) { Number = number; }

        public int Number { get; }
    }
}
