using System;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// Carries a typed message produced by validation.
    /// </summary>
    public class ValidationMessage
    {
        /// <summary>
        /// Message Type.
        /// </summary>
        public ValidationMessageType Type { get; set; }

        /// <summary>
        /// Message String.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Output String, if message could'nt be shown (f.e. service call, no user interaction possible).
        /// </summary>
        public string Output { get; set; }

        public ValidationMessage(ValidationMessageType type)
        {
            this.Type = type;
        }

        /// <summary>
        /// Parameterless constructor for serializers; Type keeps its default value.
        /// </summary>
        public ValidationMessage()
        {
        }

        public ValidationMessage(ValidationMessageType type, string message) : this(type)
        {
            this.Message = message;
        }
    }

    /// <summary>
    /// Result message of a document entry, recording whether it was saved automatically.
    /// </summary>
    public class BelegErfasungResultMessage : ValidationMessage
    {
        /// <summary>
        /// Set only through the constructor.
        /// </summary>
        public bool AutoSaved { get; private set; }

        public BelegErfasungResultMessage(ValidationMessageType type, string message, bool auto) : base(type, message)
        {
            this.AutoSaved = auto;
        }
    }
}
