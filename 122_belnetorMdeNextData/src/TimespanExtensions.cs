/*
 * Formats TimeSpans as hh:mm:ss with a leading day count when needed, and truncates them to whole
 * seconds.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    public static class TimespanExtensions
    {
        public static string ToReadableString(this TimeSpan? span)
        {
            // A null span yields null, not an empty string.
            if (span == null)
                return null;
            return ToReadableString(span.Value);
        }

        public static string ToReadableString(this TimeSpan span)
        {
            string formatted = string.Format("{0:00}:{1:00}:{2:00}",
                span.Hours, span.Minutes, span.Seconds);
            // Duration() lets negative spans count as well; 02:03:04 stays "02:03:04", while
            // 1.02:03:04 becomes "1:02:03:04".
            if (span.Duration().Days > 0)
                formatted = string.Format("{0}:{1}", span.Days, formatted);

            return formatted;
        }

        public static TimeSpan StripMilliseconds(this TimeSpan time)
        {
            // Rebuilding from Days through Seconds drops the milliseconds and any smaller ticks.
            return new TimeSpan(time.Days, time.Hours, time.Minutes, time.Seconds);
        }
    }
}
