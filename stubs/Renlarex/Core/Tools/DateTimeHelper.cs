// Stand-in for the Renlarex host: date checks and date literals for SQL (Renlarex.Core.Tools.DateTimeHelper).
using System;
using System.Globalization;

namespace Renlarex.Core.Tools
{
    public static class DateTimeHelper
    {
        /// <summary>A date is valid when it is set (after 01.01.1900, the ERP's empty date).</summary>
        public static bool IsValidDate(DateTime value) => value > new DateTime(1900, 1, 1) && value < DateTime.MaxValue.Date;
        public static bool IsValidDate(object value) => !ConversionHelper.IsNullValue(value) && IsValidDate(ConversionHelper.ToDateTime(value));

        public static bool IsValidDateTime(object value) => IsValidDate(value);

        /// <summary>A date, or a text that reads as one.</summary>
        public static bool IsDate(object value)
        {
            if (value is DateTime) return true;
            if (value == null || value is DBNull) return false;
            return DateTime.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), out _);
        }

        /// <summary>The date (and time) as a quoted SQL literal, 'yyyy-MM-dd HH:mm:ss'.</summary>
        public static string DateToAdo(DateTime value) => DateToAdo(value, true);
        public static string DateToAdo(DateTime value, bool withTime)
            => "'" + value.ToString(withTime ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd", CultureInfo.InvariantCulture) + "'";
        public static string DateToSqlServer(DateTime value) => DateToAdo(value, true);
    }
}
