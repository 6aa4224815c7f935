// Stand-in for the Renlarex host: the period helpers of the sales planning, reached by the callers as members of the
// namespace Renlarex.Core.Tools (Tools.DateToPeriode / Tools.PeriodeToDate, a standard module). A period is written
// "yyyy/n": n is the year (1), quarter, month, company period (ELBELORMandantenPerioden), ISO week or day of the year.
using System;
using System.Globalization;
using Microsoft.VisualBasic.CompilerServices;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Absatzplanung;

namespace Renlarex.Core.Tools
{
    [StandardModule]
    public static class PeriodenTools
    {
        /// <summary>The period "yyyy/n" of <paramref name="intervall"/> that contains the date.</summary>
        public static string DateToPeriode(Mandant man, DateTime datum, IntervallArten intervall)
        {
            int n;
            switch (intervall)
            {
                case IntervallArten.Quartal: n = (datum.Month - 1) / 3 + 1; break;
                case IntervallArten.Monat: n = datum.Month; break;
                case IntervallArten.OfficeLinePeriode: n = man.PeriodenManager.Perioden.Date2Periode(datum).GetValueOrDefault() % 1000; break;
                case IntervallArten.Woche: return ISOWeek(datum, out n).ToString(CultureInfo.InvariantCulture) + "/" + n.ToString(CultureInfo.InvariantCulture);
                case IntervallArten.Tag: n = datum.DayOfYear; break;
                default: n = 1; break;
            }
            return datum.Year.ToString(CultureInfo.InvariantCulture) + "/" + n.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>The first, middle or last day (<paramref name="zeitpunkt"/>) of the period "yyyy/n" of <paramref name="intervall"/>;
        /// DateTime.MinValue when the text is no such period.</summary>
        public static DateTime PeriodeToDate(Mandant man, string periode, IntervallArten intervall, AbsatzZeitpunkte zeitpunkt)
        {
            var parts = (periode ?? string.Empty).Split('/');
            if (parts.Length != 2 || !int.TryParse(parts[0], out var jahr) || !int.TryParse(parts[1], out var n) || jahr < 1 || n < 1) return DateTime.MinValue;
            DateTime beginn, ende;
            switch (intervall)
            {
                case IntervallArten.Quartal: if (n > 4) return DateTime.MinValue; beginn = new DateTime(jahr, 3 * n - 2, 1); ende = beginn.AddMonths(3).AddDays(-1); break;
                case IntervallArten.Monat: if (n > 12) return DateTime.MinValue; beginn = new DateTime(jahr, n, 1); ende = beginn.AddMonths(1).AddDays(-1); break;
                case IntervallArten.OfficeLinePeriode:
                    var p = man.PeriodenManager.Perioden[new PeriodenWert(jahr * 1000 + n)];
                    if (p.Beginn == default(DateTime)) return DateTime.MinValue;
                    beginn = p.Beginn.Date; ende = p.Ende.Date; break;
                case IntervallArten.Woche:
                    if (n > 53) return DateTime.MinValue;
                    var jan4 = new DateTime(jahr, 1, 4);
                    beginn = jan4.AddDays(-(((int)jan4.DayOfWeek + 6) % 7)).AddDays(7 * (n - 1)); ende = beginn.AddDays(6); break;
                case IntervallArten.Tag: if (n > (DateTime.IsLeapYear(jahr) ? 366 : 365)) return DateTime.MinValue; beginn = ende = new DateTime(jahr, 1, 1).AddDays(n - 1); break;
                default: beginn = new DateTime(jahr, 1, 1); ende = new DateTime(jahr, 12, 31); break;
            }
            switch (zeitpunkt)
            {
                case AbsatzZeitpunkte.Mitte: return beginn.AddDays((ende - beginn).Days / 2);
                case AbsatzZeitpunkte.Ende: return ende;
                default: return beginn;
            }
        }

        private static int ISOWeek(DateTime d, out int week)
        {
            var thursday = d.AddDays(3 - ((int)d.DayOfWeek + 6) % 7);
            week = (thursday.DayOfYear - 1) / 7 + 1;
            return thursday.Year;
        }
    }
}
