/*
 * Accepts null or empty input and otherwise requires text that DateTime.TryParse reads as a date
 * in the current culture. The message defaults to a resource text and can be replaced.
 */
using belnetor.Mde.Next.Resources;
using System;

namespace belnetor.Mde.Next
{
    public class DateValidator : IValidationRule
    {
        public bool Validate(object value)
        {
            if (value == null || string.IsNullOrEmpty(value.ToString()))
                return true;

            if (!DateTime.TryParse(value.ToString(), out var date))
                return false;

            return true;
        }

        public string ValidationMessage { get; set; } = AppResources.ErrorNotValidDate;
    }
}
