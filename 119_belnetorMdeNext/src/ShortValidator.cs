/*
 * Accepts null and whole-number text within -32768 to 32767, so "40000" fails. Values whose
 * invariant text holds a comma or dot are rejected before parsing.
 */
using belnetor.Mde.Next.Resources;
using System;
using System.Globalization;

namespace belnetor.Mde.Next
{
    public class ShortValidator : IValidationRule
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
            // The separator check stops "1,000" and "2.5" even where NumberStyles.Any would let
            // short.TryParse read the thousands form.
            if (val.Contains(",") || val.Contains("."))
                isDecimal = true;

            if (isDecimal || !short.TryParse(
                Convert.ToString(value, CultureInfo.InvariantCulture),
                NumberStyles.Any,
                NumberFormatInfo.InvariantInfo,
                out short result))
            {
                return false;
            }

            return true;
        }
    }
}
