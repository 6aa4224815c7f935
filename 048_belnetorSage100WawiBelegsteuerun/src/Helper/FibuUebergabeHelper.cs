/*
 * Adjusts a finance-transfer invoice's posting period or posting date according to a mode taken
 * from a setting that applies to all users of the client. The standard mode changes nothing, and
 * one mode recomputes the period from the document's value date. Three modes move the posting date
 * to the start, middle or end of its month, shifting it off weekends. Any exception is logged and
 * rethrown, so the caller still sees the failure.
 */
namespace belnetor.Sage100.Wawi.Belegsteuerung.Helper
{
    using belnetor.Sage100.Integration.Logging;
    using Renlarex.OfficeLine.Data.Entities.Main;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Wawi.BelegEngine;
    using System;
    using belnetor.Shared;
    using Renlarex.OfficeLine.Pelriro.Buchungsautomat;

    public static class FibuUebergabeHelper
    {
        public static void FibuUebergabeReplaceBuchungsdatumBuchungsperiode(Mandant mandant, Beleg beleg, Rechnung rechnung)
        {
            try
            {
                TraceLog.LogVerbose($"ReplaceFibuPeriode Before Replace Periode: {rechnung.Periode}");

                // The setting is read as an integer and cast to the mode. A value that matches no
                // case falls through the switch and changes nothing.
                Enum.ModusFibuUebergabeBuchungsdatumBuchungsperiode modus = (Enum.ModusFibuUebergabeBuchungsdatumBuchungsperiode)mandant.PropertyManager.PropertiesAllUsers
                    .GetInt32(250207301);

                switch (modus)
                {
                    case Enum.ModusFibuUebergabeBuchungsdatumBuchungsperiode.Standard:
                        break;

                    case Enum.ModusFibuUebergabeBuchungsdatumBuchungsperiode.BuchungsperiodeValutadatum:
                        // Looks up the period for the value date within the value date's own year.
                        // The posting date is left as it is.
                        rechnung.Periode = mandant.PeriodenManager.PeriodeCurrent(beleg.Valutadatum, beleg.Valutadatum.Year).Value;
                        break;

                    case Enum.ModusFibuUebergabeBuchungsdatumBuchungsperiode.BuchungsdatumMonatsanfang:
                        // Example: a Saturday 1st becomes Monday the 3rd, and a Sunday 1st becomes
                        // Monday the 2nd. The Sunday check runs first, and its result, a Monday,
                        // never triggers the Saturday shift.
                        var firstDayOfMonth = rechnung.BuchungsDatum.GetFirstDayOfMonth();
                        if (firstDayOfMonth.DayOfWeek == System.DayOfWeek.Sunday)
                        {
                            firstDayOfMonth = firstDayOfMonth.AddDays(1);
                        }
                        if (firstDayOfMonth.DayOfWeek == System.DayOfWeek.Saturday)
                        {
                            firstDayOfMonth = firstDayOfMonth.AddDays(2);
                        }
                        rechnung.BuchungsDatum = firstDayOfMonth;

                        break;

                    case Enum.ModusFibuUebergabeBuchungsdatumBuchungsperiode.BuchungsdatumMonatsmitte:
                        // The middle day is DaysInMonth / 2 with integer division: day 15 in 30-
                        // and 31-day months, day 14 in February. Weekend days move forward to
                        // Monday, as they do at the start of the month.
                        var middleDayOfMonth = new DateTime(rechnung.BuchungsDatum.Year, rechnung.BuchungsDatum.Month, DateTime.DaysInMonth(rechnung.BuchungsDatum.Year, rechnung.BuchungsDatum.Month) / 2);
                        if (middleDayOfMonth.DayOfWeek == System.DayOfWeek.Sunday)
                        {
                            middleDayOfMonth = middleDayOfMonth.AddDays(1);
                        }
                        if (middleDayOfMonth.DayOfWeek == System.DayOfWeek.Saturday)
                        {
                            middleDayOfMonth = middleDayOfMonth.AddDays(2);
                        }
                        rechnung.BuchungsDatum = middleDayOfMonth;

                        break;

                    case Enum.ModusFibuUebergabeBuchungsdatumBuchungsperiode.BuchungsdatumMonatsende:
                        // The month end moves backward to Friday: Sunday minus 2 days, Saturday
                        // minus 1. Example: a Sunday 31st becomes Friday the 29th, so the date
                        // stays inside the month.
                        var lastDayOfMonth = rechnung.BuchungsDatum.GetLastDayOfMonth();
                        if (lastDayOfMonth.DayOfWeek == System.DayOfWeek.Sunday)
                        {
                            lastDayOfMonth = lastDayOfMonth.AddDays(-2);
                        }
                        if (lastDayOfMonth.DayOfWeek == System.DayOfWeek.Saturday)
                        {
                            lastDayOfMonth = lastDayOfMonth.AddDays(-1);
                        }
                        rechnung.BuchungsDatum = lastDayOfMonth;
                        break;
                }
                // Only the period is traced, so changes to the posting date do not appear in these
                // log lines.
                TraceLog.LogVerbose($"ReplaceFibuPeriode After Replace Periode: {rechnung.Periode}");
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                TraceLog.LogVerbose($"END ReplaceFibuPeriode");
            }
        }
    }
}
