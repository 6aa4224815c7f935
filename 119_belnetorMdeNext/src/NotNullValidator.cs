using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next
{
    public class NotNullValidator : IValidationRule
    {
        /// <summary>
        /// Message shown when no custom one is set or after a failed check.
        /// </summary>
        private readonly string defaultMessage = AppResources.ErrorValueNotNull;

        private string _message;
        public string ValidationMessage
        {
            get => string.IsNullOrWhiteSpace(_message) ? defaultMessage : _message;
            set => _message = value;
        }

        public bool Validate(object value)
        {
            // Whitespace-only text counts as missing.
            if (value == null || string.IsNullOrWhiteSpace(value.ToString()))
            {
                // A failure overwrites any custom message with the default.
                ValidationMessage = defaultMessage;
                return false;
            }

            return true;
        }
    }
}
