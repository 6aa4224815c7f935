using System;

namespace belnetor.Shared
{
    /// <summary>
    /// Calendar helper beside belnetor.Shared.DateExtensions (109): the first day of a month.
    /// </summary>
    public static class DateFirstDayExtensions
    {
        /// <summary>
        /// First day of the value's month, keeping the time of day.
        /// </summary>
        public static DateTime GetFirstDayOfMonth(this DateTime value)
        {
            return value.AddDays(1 - value.Day);
        }
    }
}
