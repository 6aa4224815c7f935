namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Key of a pallet: company, shipping unit, document year.
    /// </summary>
    public class PaletteKey
    {
        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
    }
}
