/*
 * Carries a validation result as a ValidationMessageType plus optional Message, MessageDetails and
 * Output texts; BelegErfasungResultMessage adds an AutoSaved flag that only its constructor can
 * set.
 */
namespace belnetor.Mde.Next.Data
{
    public class ValidationMessage
    {
        public ValidationMessageType Type { get; set; }
        public string Message { get; set; }
        /// <summary>
        /// No constructor sets Output; callers assign it afterwards.
        /// </summary>
        public string Output { get; set; }
        public string MessageDetails { get; set; }

        public ValidationMessage(ValidationMessageType type)
        {
            this.Type = type;
        }

        /// <summary>
        /// Leaves Type at the enum's default value and every text null.
        /// </summary>
        public ValidationMessage() { }

        public ValidationMessage(ValidationMessageType type, string message) : this(type)
        {
            this.Message = message;
        }

        public ValidationMessage(ValidationMessageType type, string message, string messageDetails) : this(type)
        {
            this.Message = message;
            this.MessageDetails = messageDetails;
        }
    }


    public class BelegErfasungResultMessage : ValidationMessage
    {
        public bool AutoSaved { get; private set; }

        /// <summary>
        /// Every parameter is optional, so new BelegErfasungResultMessage() gives Type NoMessage,
        /// Message null and AutoSaved false.
        /// </summary>
        public BelegErfasungResultMessage(ValidationMessageType type = ValidationMessageType.NoMessage, string message = null, bool auto = false) : base(type, message)
        {
            this.AutoSaved = auto;

        }
    }
}
