/*
 * Fails for null, empty or whitespace-only text, so a value whose ToString gives only spaces
 * counts as missing. The message falls back to the resource default when no custom text is set.
 */
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next
{
    public class NotNullValidator : IValidationRule
    {
        /// <summary>
        /// Message shown when no custom one is set.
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
            if (value == null || string.IsNullOrWhiteSpace(value.ToString()))
            {
                return false;
            }

            return true;
        }
    }
}
