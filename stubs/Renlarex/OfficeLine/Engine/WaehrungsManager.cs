// Stand-in for the Renlarex host: the company's currencies (Renlarex.OfficeLine.Engine.WaehrungsManager;
// Waehrung is one currency). The own currency is the company property 59100 (default EUR).
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class WaehrungsManager
    {
        internal const int PropertyEigenwaehrung = 59100;
        private readonly Mandant _mandant;

        public WaehrungsManager(Mandant mandant) { _mandant = mandant; }

        public Waehrung GetEigenwaehrung(short jahr)
        {
            var wkz = _mandant.PropertyManager.GetStringValue(PropertyEigenwaehrung);
            return new Waehrung(string.IsNullOrEmpty(wkz) ? "EUR" : wkz);
        }
    }

    public class Waehrung
    {
        public Waehrung(string wkz) { Wkz = wkz; }
        public string Wkz { get; }
    }
}
