// Stand-in for the Renlarex host: a currency (Renlarex.OfficeLine.Engine.Waehrung): decimals, rounding, exchange rate.
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class Waehrung
    {
        public string Kennzeichen { get; set; }
        /// <summary>The currency code under its other name.</summary>
        public string Wkz => Kennzeichen;
        public short Nachkommastellen { get; set; } = 2;
        public decimal Kurs { get; set; } = 1m;
        public bool Floating { get; set; }

        public decimal Round(decimal value) => Math.Round(value, Nachkommastellen, MidpointRounding.AwayFromZero);
        public bool IsFloating(int periode, Waehrung eigenwaehrung) => Floating && eigenwaehrung?.Kennzeichen != Kennzeichen;
        public decimal GetRate(short mandant, int periode) => Kurs;
        /// <summary>A currency with a fixed euro rate (not floating) converts through the euro.</summary>
        public bool IsEURCompatible(int periode) => !Floating;
        public decimal RoundCash(decimal value) => Round(value);
        public decimal GetRate(short mandant, int periode, WaehrungskursTyp typ) => Kurs;
    }
}
