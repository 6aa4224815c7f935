using System;

namespace belnetor.Shared
{
    /// <summary>
    /// Calendar helpers on DateTime; each keeps the time of day of the given value.
    /// </summary>
    public static class DateExtensions
    {
        /// <summary>
        /// Last day of the value's month.
        /// </summary>
        public static DateTime GetLastDayOfMonth(this DateTime value)
        {
            return value.AddDays(DateTime.DaysInMonth(value.Year, value.Month) - value.Day);
        }

        /// <summary>
        /// The first date on or after the value that falls on the given weekday.
        /// </summary>
        public static DateTime GetNextWeekDay(this DateTime value, DayOfWeek dayOfWeek)
        {
            return value.AddDays(((int)dayOfWeek - (int)value.DayOfWeek + 7) % 7);
        }

        /// <summary>
        /// The first date on or after the value whose day of month is the given day (the last day
        /// of a month that is shorter).
        /// </summary>
        public static DateTime GetNextTagDerMonat(this DateTime value, int tag)
        {
            var day = Math.Min(tag, DateTime.DaysInMonth(value.Year, value.Month));
            if (day >= value.Day)
                return value.AddDays(day - value.Day);

            var next = value.AddDays(1 - value.Day).AddMonths(1);
            return next.AddDays(Math.Min(tag, DateTime.DaysInMonth(next.Year, next.Month)) - 1);
        }
    }
}
