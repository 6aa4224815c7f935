/*
 * Does date arithmetic in the database: working days and Karenz days are each computed by one
 * scalar SQL function call, using the Mandant Id. The calendar week is computed locally.
 */
using System;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions
{
    public static class SageDateTimeExtensions
    {
        public static DateTime AddWorkingDays(this DateTime aDateTime, Mandant man, int days)
        {
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("select dbo.abaAddWorkingDays(@mandant, @datum, @days)");
            cmd.AppendInParameter("mandant", typeof(short), man.Id);
            cmd.AppendInParameter("datum", typeof(DateTime), aDateTime);
            cmd.AppendInParameter("days", typeof(int), days);

            // A scalar call returns one row; if no row is read, an ApplicationException naming the
            // function is thrown instead of a default date being returned.
            using (var reader = cmd.ExecuteReader())
            {
                if (reader.Read())
                    return ConversionHelper.ToDateTime(reader[0]);
            }

            throw new ApplicationException("dbo.abaAddWorkingDays()");
        }

        public static DateTime AddKarenzDays(this DateTime aDateTime, Mandant man, string artikelnummer, bool reverse = false)
        {
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("select dbo.talraVanGetLieferterminMitKarenztage(@Mandant, @Liefertermin, @Artikelnummer, @reverse)");
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("Liefertermin", typeof(DateTime), aDateTime);
            // A null article number is sent as an empty string.
            cmd.AppendInParameter("Artikelnummer", typeof(string), artikelnummer ?? string.Empty);
            cmd.AppendInParameter("reverse", typeof(short), reverse);

            using (var reader = cmd.ExecuteReader())
            {
                if(reader.Read())
                    return ConversionHelper.ToDateTime(reader[0]);
            }
            throw new ApplicationException("dbo.talraVanGetLieferterminMitKarenztage()");
        }

        public static int Kalenderwoche(this DateTime aDateTime)
        {
            // Gives the week number from the CalendarWeekDIN1355 calculation of the shared tools.
            return CalendarWeekDIN1355.FromDate(aDateTime).ToInt32;
        }
    }
}
