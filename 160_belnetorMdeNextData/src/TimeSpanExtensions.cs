/*
 * Formats a TimeSpan as hh:mm:ss from its Hours, Minutes and Seconds parts, adds a leading day
 * count when the span covers at least one day, and strips milliseconds; the nullable overload
 * returns null for null.
 */
using System;

namespace belnetor.MdeNext.Data
{
    public static class TimespanExtensions
    {
        public static string ToReadableString(this TimeSpan? span)
        {
            if (span == null)
            {
                return null;
            }

            return ToReadableString(span.Value);
        }

        public static string ToReadableString(this TimeSpan span)
        {
            string formatted = string.Format("{0:00}:{1:00}:{2:00}",
                                             span.Hours,
                                             span.Minutes,
                                             span.Seconds);

            // Duration() lets negative spans pass the day test too; for example 1 day 2:03:04
            // formats as "1:02:03:04".
            if (span.Duration().Days > 0)
            {
                formatted = $"{span.Days}:{formatted}";
            }

            return formatted;
        }

        public static TimeSpan StripMilliseconds(this TimeSpan time)
        {
            // Rebuilding from whole components drops milliseconds and smaller ticks; for example
            // 1.02:03:04.567 becomes 1.02:03:04.
            return new TimeSpan(time.Days, time.Hours, time.Minutes, time.Seconds);
        }

    }
}
