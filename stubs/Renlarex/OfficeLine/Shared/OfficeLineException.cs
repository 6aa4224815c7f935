// Stand-in for the Renlarex host: the host's base exception, with an optional error number
// (Renlarex.OfficeLine.Shared.OfficeLineException).
using System;
using System.Runtime.Serialization;

namespace Renlarex.OfficeLine.Shared
{
    [Serializable]
    public class OfficeLineException : Exception
    {
        public OfficeLineException() { }
        public OfficeLineException(string message) : base(message) { }
        public OfficeLineException(string message, Exception innerException) : base(message, innerException) { }
        public OfficeLineException(int errorNumber, string message) : base(message) { ErrorNumber = errorNumber; }
        public OfficeLineException(int errorNumber, string message, Exception innerException) : base(message, innerException) { ErrorNumber = errorNumber; }
        /// <summary>Kinds of error by number (078: a pallet line named by the hand-held is missing; the number 078 uses for its own checks).</summary>
        public enum ArtError { PmPalettePositionNichtVorhanden = 25020 }
        public OfficeLineException(ArtError art, string message) : this((int)art, message) { }
        protected OfficeLineException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            ErrorNumber = info.GetInt32("ErrorNumber");
        }

        public int ErrorNumber { get; }
        public int Number => ErrorNumber;

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("ErrorNumber", ErrorNumber);
        }
    }
}
