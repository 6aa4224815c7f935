using System;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Feiertage.BusinessLogic
{
    /// <summary>
    /// Working days of the company: Saturdays, Sundays and the holidays in abaFeiertage are no working
    /// days. A holiday row with Adresse 0 holds for everybody, one with an address number only for that
    /// customer or supplier.
    /// </summary>
    public class FeiertagManager
    {
        private readonly Mandant _man;

        public FeiertagManager(Mandant man)
        {
            _man = man;
        }

        public bool IstArbeitstag(DateTime datum, int adresse = 0)
        {
            if (datum.DayOfWeek == DayOfWeek.Saturday || datum.DayOfWeek == DayOfWeek.Sunday)
                return false;
            return !_man.MainDevice.Exists("select 1 from abaFeiertage with (readuncommitted) where Mandant = @Mandant and Datum = @datum and Adresse in (0, @adresse)",
                                           new { Mandant = _man.Id, datum = datum.Date, adresse });
        }

        /// <summary>
        /// The date itself when it is a working day, else the next working day in the direction
        /// <paramref name="richtung"/> (1 later, -1 earlier). With <paramref name="adressFeiertage"/> the holidays of
        /// <paramref name="adresse"/> count too. <paramref name="wbz"/> is the lead time the date was computed with.
        /// </summary>
        public DateTime GetValidDatum(DateTime datum, int wbz, int richtung = 1, bool adressFeiertage = false, int adresse = 0)
        {
            var step = richtung < 0 ? -1 : 1;
            var result = datum;
            while (!IstArbeitstag(result, adressFeiertage ? adresse : 0))
                result = result.AddDays(step);
            return result;
        }

        /// <summary>True when the date is no working day (weekend or holiday; the address's holidays count with <paramref name="adressFeiertage"/>).</summary>
        public bool ValidateFeiertag(DateTime datum, int adresse, bool adressFeiertage) => !IstArbeitstag(datum, adressFeiertage ? adresse : 0);
    }
}
