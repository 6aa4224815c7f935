// Stand-in for the Renlarex host: commercial rounding, halves away from zero (Renlarex.OfficeLine.Shared.Mathematic).
using System;

namespace Renlarex.OfficeLine.Shared
{
    public static class Mathematic
    {
        public static decimal Min(decimal a, decimal b) => Math.Min(a, b);
        public static decimal Round(decimal value, int decimals) => Math.Round(value, decimals, MidpointRounding.AwayFromZero);
        public static double Round(double value, int decimals) => Math.Round(value, decimals, MidpointRounding.AwayFromZero);
        /// <summary>Without decimals given: to four places (as the VB pallet code 020 rounds the same figures).</summary>
        public static decimal Round(decimal value) => Round(value, 4);

        /// <summary>Plain rounding, then type 1 rounds up and type 2 down by one step when the plain result is off
        /// in that direction.</summary>
        public static decimal Round(decimal value, int decimals, short roundingType)
        {
            var result = Round(value, decimals);
            var step = 1m / (decimal)Math.Pow(10, decimals);
            if (roundingType == 1 && result < value) result += step;
            else if (roundingType == 2 && result > value) result -= step;
            return result;
        }
    }
}
