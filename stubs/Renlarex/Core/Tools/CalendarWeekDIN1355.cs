// Stand-in for the Renlarex host: a calendar week by DIN 1355 / ISO 8601 (weeks start on Monday, week 1 holds the
// first Thursday) (Renlarex.Core.Tools.CalendarWeekDIN1355).
using System;
using System.Globalization;

namespace Renlarex.Core.Tools
{
    public class CalendarWeekDIN1355
    {
        public CalendarWeekDIN1355(int year, int week)
        {
            Year = year;
            Week = week;
        }

        public int Year { get; }
        public int Week { get; }
        /// <summary>The week as yyyyww, e.g. 202651.</summary>
        public int ToInt32 => Year * 100 + Week;

        public static CalendarWeekDIN1355 FromDate(DateTime date)
        {
            // the Thursday of the date's week decides the year and the week
            var thursday = date.Date.AddDays(3 - ((int)date.DayOfWeek + 6) % 7);
            var week = (thursday.DayOfYear - 1) / 7 + 1;
            return new CalendarWeekDIN1355(thursday.Year, week);
        }
    }
}
