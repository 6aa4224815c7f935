/*
 * Truncates a DateTime to whole seconds by joining its date with its time of day stripped of
 * milliseconds.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    public static class DateTimeExtensions
    {
        public static DateTime StripMilliseconds(this DateTime date)
        {
            return date.Date + date.TimeOfDay.StripMilliseconds();
        }
    }
}
