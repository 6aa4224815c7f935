using System;

namespace belnetor.Shared
{
    public static class DateExtensions
    {
        /// <summary>
        /// Tag des Jahres (1 bis 366) des Datums.
        /// </summary>
        public static int GetCurrentDayOfYear(this DateTime date) => date.DayOfYear;
    }
}
