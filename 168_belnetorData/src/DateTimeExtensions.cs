using System;
    
namespace belnetor.Data
{
    public static class DateTimeExtensions
    {

        /// <summary>
        /// Creates a long timestamp yyMMddHHmmssfff from DateTime
        /// </summary>
        /// <param name="date">the date</param>
        /// <returns>long stamp</returns>
        public static long ToLongStamp(this DateTime date)
        {
            // A 15-digit stamp. For example, 2024-03-05 14:07:09.123 gives 240305140709123. A year
            // ending in 00 to 09 has fewer digits after parsing.
            return long.Parse(date.ToString("yyMMddHHmmssfff"));
        }


    }
}
