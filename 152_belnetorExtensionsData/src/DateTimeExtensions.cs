/*
 * Packs a DateTime into its yyMMddHHmmssfff digits as a long.
 */
using System;

namespace belnetor.Extensions.Data
{
    public static class DateTimeExtensions
    {
        public static long ToLongStamp(this DateTime date)
        {
            return long.Parse(date.ToString("yyMMddHHmmssfff"));
        }
    }
}
