// Stand-in for the Renlarex host: common tools, rounding of stock quantities (Renlarex.OfficeLine.Wawi.Utilities.CommonTools;
// Rundungsmodus is its rounding mode).
using System;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Wawi.Utilities
{
    public static class CommonTools
    {
        public enum Rundungsmodus : short
        {
            Kaufmaennisch = 0,
            Aufrunden = 1,
            Abrunden = 2
        }

        public static decimal RoundLagerbestand(decimal menge, short nachkommastellen, Rundungsmodus modus)
            => Mathematic.Round(menge, nachkommastellen, (short)modus);

        public static decimal RoundLagerbestand(decimal menge, short nachkommastellen) => RoundLagerbestand(menge, nachkommastellen, Rundungsmodus.Kaufmaennisch);
    }
}
