namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// Unit conversion of a quantity as an extension (026 PalMengenCalculator): isBasisMenge multiplies by the factor,
    /// otherwise divides; rounded to nachkommastellen.
    /// </summary>
    public static class ArtikelMengenExtensions
    {
        public static decimal Transform(this decimal menge, decimal umrechnungFaktor, bool isBasisMenge, short nachkommastellen)
        {
            return ArtikelMengen.Transform(menge, umrechnungFaktor, isBasisMenge, nachkommastellen, 0);
        }
    }
}
