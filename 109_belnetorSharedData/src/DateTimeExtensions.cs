using System;

namespace belnetor.Shared.Data
{
    public static class DateTimeExtensions
    {
        private static readonly DateTime MinSageDate = new DateTime(1900, 1, 1);
        private static readonly DateTime MaxSageDate = new DateTime(2079, 6, 6);

        /// <summary>
        /// True for dates the ERP database can store (its date columns are smalldatetime,
        /// 1900-01-01 to 2079-06-06); default(DateTime) is not valid.
        /// </summary>
        public static bool IsSageValidDateTime(this DateTime value) => value >= MinSageDate && value <= MaxSageDate;
    }
}
