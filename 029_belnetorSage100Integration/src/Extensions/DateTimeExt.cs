/*
 * Adds working days to a date by calling the database function dbo.abaAddWorkingDays for a
 * Mandant, inside the given transaction.
 */
using System;
using System.Data;
using Dapper;

namespace belnetor.Sage100.Integration.Extensions
{
    public static class DateTimeExt
    {
        private const string ADD_WORKING_DAYS = "select dbo.abaAddWorkingDays(@mandant, @datum, @days) AS Datum";

        public static DateTime AddWorkingDays(this DateTime date, IDbConnection conn, IDbTransaction trans, Int16 manId, Int16 days)
        {
            // The date, Mandant and day count are passed as parameters; QueryFirst throws when no
            // row comes back.
            var result = conn.QueryFirst<DateTime>(ADD_WORKING_DAYS, new { mandant = manId, datum = date, days = days }, trans);
            return result;
        }
    }
}
