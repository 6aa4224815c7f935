using System;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Reservierungen.Helper
{
    /// <summary>
    /// Helpers of the reservation capture.
    /// </summary>
    internal static class ReservierungsFunctions
    {
        /// <summary>Takes a batch's user-field value into a reservation's user field (a database null as no value).</summary>
        public static void FillUserFieldValue(UserDefinedField udf, object value)
        {
            udf.Value = value is DBNull ? null : value;
        }
    }
}
