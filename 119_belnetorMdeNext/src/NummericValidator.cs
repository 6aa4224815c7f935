/*
 * Accepts null and any text that double.TryParse reads in the invariant culture with
 * NumberStyles.Any, such as "1.5" or "-3".
 */
using belnetor.Mde.Next.Resources;
using System;
using System.Globalization;

namespace belnetor.Mde.Next
{
    public class NummericValidator : IValidationRule
    {
        private readonly string defaultMessage = AppResources.ValueIsNotANumber;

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

            // NumberStyles.Any allows thousands separators, and the invariant culture uses a comma
            // for them, so "1,5" passes as 15 instead of failing.
            if (!double.TryParse(
                Convert.ToString(value, CultureInfo.InvariantCulture),
                NumberStyles.Any,
                NumberFormatInfo.InvariantInfo,
                out double result))
            {
                return false;
            }

            return true;
        }
    }
}
