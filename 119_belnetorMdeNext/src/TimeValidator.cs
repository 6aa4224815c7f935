/*
 * Accepts null or empty input and otherwise requires text that TimeSpan.TryParse accepts, such as
 * "08:30". The message defaults to a resource text and can be replaced.
 */
using belnetor.Mde.Next.Resources;
using System;

namespace belnetor.Mde.Next
{
    public class TimeValidator : IValidationRule
    {
        public bool Validate(object value)
        {
            if (value == null || string.IsNullOrEmpty(value.ToString()))
                return true;

            if (!TimeSpan.TryParse(value.ToString(), out var ts))
                return false;

            return true;
        }

        public string ValidationMessage { get; set; } = AppResources.ErrorNotValidTime;
    }
}
