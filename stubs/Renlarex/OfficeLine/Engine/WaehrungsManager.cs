// Stand-in for the Renlarex host: the company's currencies (Renlarex.OfficeLine.Engine.WaehrungsManager). The own currency is
// the company's (ELBELORMandanten.Waehrung, default EUR); every currency has 2 decimals and rate 1.
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class WaehrungsManager
    {
        private readonly Mandant _man;

        public WaehrungsManager(Mandant man) { _man = man; }

        private string Eigen()
        {
            try
            {
                var w = _man.MainDevice.Lookup.GetString("Waehrung", "ELBELORMandanten", "Mandant = " + _man.Id);
                return string.IsNullOrEmpty(w) ? "EUR" : w;
            }
            catch (Exception) { return "EUR"; }
        }

        public Waehrung GetWaehrung(string kennzeichen) => new Waehrung { Kennzeichen = string.IsNullOrEmpty(kennzeichen) ? Eigen() : kennzeichen };
        public Waehrung WaehrungEUR => GetWaehrung("EUR");
        public Waehrung GetEigenwaehrung(int periode) => GetWaehrung(Eigen());
        public Waehrung GetEigenwaehrung() => GetWaehrung(Eigen());
        /// <summary>The company's own currency.</summary>
        public Waehrung WaehrungMandant => GetWaehrung(Eigen());
        /// <summary>An amount in <paramref name="fremdwaehrung"/> in the company's currency (divided by the rate).</summary>
        public decimal ConvertToEigenwaehrung(decimal betrag, Waehrung fremdwaehrung) => fremdwaehrung == null || fremdwaehrung.Kurs == 0 ? betrag : betrag / fremdwaehrung.Kurs;
        /// <summary>An amount in the company's currency in <paramref name="fremdwaehrung"/> (times the rate).</summary>
        public decimal ConvertToFremdwaehrung(decimal betrag, Waehrung fremdwaehrung) => fremdwaehrung == null ? betrag : betrag * fremdwaehrung.Kurs;
        public decimal ConvertToEigenwaehrung(decimal betrag, Waehrung fremdwaehrung, decimal kurs, int periode) => kurs == 0 ? betrag : betrag / kurs;
        public decimal ConvertToFremdwaehrung(decimal betrag, Waehrung fremdwaehrung, decimal kurs, int periode) => betrag * kurs;
        public bool IsFremdwaehrung(string kennzeichen, int periode) => !string.IsNullOrEmpty(kennzeichen) && !string.Equals(kennzeichen, Eigen(), StringComparison.OrdinalIgnoreCase);
            /// <summary>The company's currencies known here (its own and EUR).</summary>
        public System.Collections.Generic.IEnumerable<Waehrung> Waehrungen => new[] { GetWaehrung(Eigen()), WaehrungEUR };
}
}
