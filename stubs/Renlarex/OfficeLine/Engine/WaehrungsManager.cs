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
        public Waehrung GetEigenwaehrung(int periode) => GetWaehrung(Eigen());
        public bool IsFremdwaehrung(string kennzeichen, int periode) => !string.IsNullOrEmpty(kennzeichen) && !string.Equals(kennzeichen, Eigen(), StringComparison.OrdinalIgnoreCase);
    }
}
