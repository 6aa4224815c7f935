/*
 * Removes the milliseconds of a DateTime by keeping its Date and rebuilding its time of day
 * through TimeSpan.StripMilliseconds.
 */
using System;

namespace belnetor.MdeNext.Data
{
    public static class DateTimeExtensions
    {
        public static DateTime StripMilliseconds(this DateTime date)
        {
            return date.Date + date.TimeOfDay.StripMilliseconds();
        }
    }
}
