// Stand-in for the Renlarex host: date helpers of Renlarex.Core.Tools (DateTimeHelper), only the members called.
using System;

namespace Renlarex.Core.Tools
{
    public static class DateTimeHelper
    {
        // The range SQL Server's datetime can hold (1753-01-01 .. 9999-12-31).
        private static readonly DateTime SqlMin = new DateTime(1753, 1, 1);

        /// <summary>True for a date the database can store (not the empty date DateTime.MinValue).</summary>
        public static bool IsValidDateTime(DateTime value) => value >= SqlMin && value <= DateTime.MaxValue;
        public static bool IsValidDate(DateTime value) => IsValidDateTime(value);
    }
}
