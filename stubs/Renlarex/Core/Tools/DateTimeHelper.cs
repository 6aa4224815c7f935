// Stand-in for the Renlarex host type Renlarex.Core.Tools.DateTimeHelper: date checks and SQL date literals.
using System;
using System.Globalization;

namespace Renlarex.Core.Tools
{
    public static class DateTimeHelper
    {
        private static readonly DateTime Min = new DateTime(1900, 1, 1);

        /// <summary>A date literal the T-SQL side reads: '{yyyy-MM-dd HH:mm:ss}' (with time) or '{yyyy-MM-dd}'.</summary>
        public static string DateToAdo(DateTime value) => DateToAdo(value, true);
        public static string DateToAdo(DateTime value, bool withTime)
            => "'" + value.ToString(withTime ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd", CultureInfo.InvariantCulture) + "'";
        /// <summary>A date as Germans write it: dd.MM.yyyy.</summary>
        public static string DateToGerman(DateTime value) => value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture);
        public static string DateToSqlServer(DateTime value) => DateToAdo(value, true);
        /// <summary>A date literal of Access (Jet) SQL: #MM/dd/yyyy HH:mm:ss#.</summary>
        public static string DateToJet(DateTime value) => "#" + value.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "#";

        public static bool IsDate(object value)
        {
            if (value is DateTime) return true;
            if (value == null || value is DBNull) return false;
            return DateTime.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), out _);
        }

        /// <summary>A date on or after 1900-01-01 (the host's empty date is before).</summary>
        public static bool IsValidDate(object value) => IsDate(value) && ConversionHelper.ToDateTime(value) >= Min;
        public static bool IsValidDateTime(object value) => IsValidDate(value);
        public static bool IsValidDate(this DateTime value) => IsValidDate((object)value);
        public static bool IsValidDate(this DateTime? value) => value.HasValue && IsValidDate((object)value.Value);
        public static bool IsValidDateTime(this DateTime value) => IsValidDate((object)value);
    }
}
