/*
 * Checks that a value parses as a decimal strictly above zero, and unlike the other rules here
 * treats null as invalid. Validate rewrites ValidationMessage to name the check that failed, so
 * read the message only after calling it.
 */
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next
{
    public class GreatorThanZeroValidator : IValidationRule
    {
        private readonly string defaultMessage = AppResources.ErrorValueShouldBeGreaterThanZero;

        private string _message;
        public string ValidationMessage
        {
            get => string.IsNullOrWhiteSpace(_message) ? defaultMessage : _message;
            set => _message = value;
        }

        public bool Validate(object value)
        {
            if (value == null)
                return false;

            if (!decimal.TryParse(value.ToString(), out decimal decVal))
            {
                // This overwrites any custom message set earlier, and the zero check below does
                // the same with the default text.
                ValidationMessage = AppResources.ErrorValueShoulBeNumeric;
                return false;
            }

            if (decVal <= decimal.Zero)
            {
                ValidationMessage = defaultMessage;
                return false;
            }

            return true;
        }
    }
}
