// Stand-in for the Renlarex host: a calendar week after DIN 1355 / ISO 8601 (Renlarex.Core.Tools.CalendarWeekDIN1355); ToInt32 = year * 100 + week.
using System;
using System.Globalization;

namespace Renlarex.Core.Tools
{
    public struct CalendarWeekDIN1355
    {
        public CalendarWeekDIN1355(int year, int week)
        {
            Year = year;
            Week = week;
        }

        public int Year { get; private set; }
        public int Week { get; private set; }
        /// <summary>The week as yyyyww, e.g. 202651.</summary>
        public int ToInt32 => Year * 100 + Week;

        /// <summary>The week of a number yyyyww (six digits, week 01-53); any other number is read as a day (days since
        /// 1899-12-30, as the host's ConversionHelper.ToInt32 gives a date) and gives that day's week.</summary>
        public static CalendarWeekDIN1355 FromInt32(int value)
            => value < 100000 || value > 999999 || value % 100 == 0 || value % 100 > 53 ? FromDate(DateTime.FromOADate(value)) : new CalendarWeekDIN1355(value / 100, value % 100);

        /// <summary>The Monday of the week.</summary>
        public DateTime FirstDayDate
        {
            get
            {
                var jan4 = new DateTime(Year, 1, 4);
                return jan4.AddDays(-(((int)jan4.DayOfWeek + 6) % 7) + (Week - 1) * 7);
            }
        }

        /// <summary>The Sunday of the week (022).</summary>
        public DateTime LastDayDate => FirstDayDate.AddDays(6);

        public static CalendarWeekDIN1355 FromDate(DateTime date)
        {
            // the week belongs to the year of its Thursday
            var thursday = date.Date.AddDays(3 - ((int)date.DayOfWeek + 6) % 7);
            return new CalendarWeekDIN1355(thursday.Year, (thursday.DayOfYear - 1) / 7 + 1);
        }
    }
}
