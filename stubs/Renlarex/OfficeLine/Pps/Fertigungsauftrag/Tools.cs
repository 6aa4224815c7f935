// Stand-in for the Renlarex host: production order tools, the shrinkage of a quantity
// (Renlarex.OfficeLine.Pps.Fertigungsauftrag.Tools).
using System;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public static class Tools
    {
        /// <summary>The quantity including shrinkage: percent ("P" or empty) adds schwund % of the quantity, any other
        /// kind adds schwund as a fixed quantity; rounded to the decimals.</summary>
        public static decimal SchwundCalculate(decimal schwund, string schwundart, decimal menge, short nachkommastellen)
        {
            if (schwund == 0) return menge;
            var result = string.IsNullOrEmpty(schwundart) || schwundart.StartsWith("P", StringComparison.OrdinalIgnoreCase)
                ? menge * (1 + schwund / 100m)
                : menge + schwund;
            return Mathematic.Round(result, nachkommastellen);
        }
    }
}
