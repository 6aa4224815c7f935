/*
 * Accepts null and whole-number text within the int range, and rejects any value whose invariant
 * text holds a comma or dot. Formatting with the invariant culture means the same value gives the
 * same text on every device.
 */
using belnetor.Mde.Next.Resources;
using System;
using System.Globalization;

namespace belnetor.Mde.Next
{
    public class IntValidator : IValidationRule
    {
        private readonly string defaultMessage = AppResources.InvalidCharakter;

        private string _message;
        public string ValidationMessage
        {
            get => string.IsNullOrWhiteSpace(_message) ? defaultMessage : _message;
            set => _message = value;
        }

        public bool Validate(object value)
        {
            if (value == null)
                return true;

            bool isDecimal = false;
            var val = Convert.ToString(value, CultureInfo.InvariantCulture);
            // The separator check runs first, so "1,000" and "2.5" fail even though
            // NumberStyles.Any would let int.TryParse read the thousands form.
            if (val.Contains(",") || val.Contains("."))
                isDecimal = true;

            if (isDecimal || !int.TryParse(
                Convert.ToString(value, CultureInfo.InvariantCulture),
                NumberStyles.Any,
                NumberFormatInfo.InvariantInfo,
                out int result))
            {
                return false;
            }

            return true;
        }
    }
}
