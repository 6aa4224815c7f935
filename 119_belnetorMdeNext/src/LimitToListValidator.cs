/*
 * Accepts null or blank input and otherwise requires a case-insensitive match in ValidValues,
 * which the caller must fill before Validate runs.
 */
using belnetor.Mde.Next.Resources;
using System.Collections.Generic;

namespace belnetor.Mde.Next
{
    public class LimitToListValidator : IValidationRule
    {
        private readonly string defaultMessage = AppResources.ErrorInalidValue;
        public List<string> ValidValues { get; set; }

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

            if (string.IsNullOrWhiteSpace(value.ToString()))
                return true;

            // Both sides go through ToUpper, so "abc" matches an entry "ABC"; with an empty list
            // every non-blank value fails.
            if (!this.ValidValues.Exists(a => a.ToUpper() == value.ToString().ToUpper()))
            {
                return false;
            }

            return true;
        }
    }
}
