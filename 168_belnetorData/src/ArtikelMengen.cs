/*
 * Converts a quantity between base and alternate unit by a factor, then rounds it to the given
 * decimals using the chosen rounding mode.
 */
using System;

namespace belnetor.Data
{
    public class ArtikelMengen
    {
        public static decimal Transform(decimal menge, decimal umrechnungFaktor, bool isBasisMenge, short nachkommastellen, short rundungArt)
        {
            // A zero factor returns the input unrounded and avoids dividing by zero.
            if (umrechnungFaktor.CompareTo(decimal.Zero) == 0)
                return menge;

            decimal mg = !isBasisMenge
                                ? menge / umrechnungFaktor
                                : menge * umrechnungFaktor;

            decimal rm = Mathematic.Round(mg, nachkommastellen);
            switch (rundungArt)
            {
                // Mode 1 rounds up: 2.341 at 2 decimals rounds to 2.34, which is below 2.341, so
                // 2.35 is returned. Mode 2 rounds down, and any other mode keeps commercial
                // rounding.
                case 1:
                    if (rm < mg)
                    {
                        rm = rm + Convert.ToDecimal(1 / Math.Pow(10, nachkommastellen));
                    }
                    break;
                case 2:
                    if (rm > mg)
                    {
                        rm = rm - Convert.ToDecimal(1 / Math.Pow(10, nachkommastellen));
                    }
                    break;
            }
            return rm;
        }
    }
}
