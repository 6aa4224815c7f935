/*
 * Converts a quantity between units with a conversion factor, then rounds it the way
 * Mathematic.Round with a rounding type does: nearest at the given decimals, then forced up for
 * type 1 or down for type 2.
 */
namespace belnetor.Extensions.Data.FromSage
{

    public static class ArtikelMengen
    {

        public static decimal Transform(decimal menge, decimal umrechnungFaktor, bool isBasisMenge,
            short nachkommastellen, short rundungArt)
        {

            // A zero factor returns the quantity unconverted and unrounded, which also avoids
            // dividing by zero. Example: 10 divided by factor 3 at two decimals gives 3.33, or
            // 3.34 with type 1.
            if (umrechnungFaktor.CompareTo(0) == 0)
                return menge;
            decimal value = isBasisMenge ? menge * umrechnungFaktor : menge / umrechnungFaktor;
            decimal val = Mathematic.Round(value, nachkommastellen);
            switch (rundungArt)
            {
                case 1:
                    if (val < value) // auf aufwaerts runden
                        val += System.Convert.ToDecimal(1 / System.Math.Pow(10, nachkommastellen));
                    break;
                case 2:
                    if (val > value) // auf abwaerts runden
                        val -= System.Convert.ToDecimal(1 / System.Math.Pow(10, nachkommastellen));
                    break;
            }
            return val;
        }
    }
}
