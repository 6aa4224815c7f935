namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Hook after a pallet position's quantity changed (PalettePosItem.SetMenge), with the quantity before the change.
    /// The first commit names no rule for it; it changes nothing.
    /// </summary>
    public static class AurPalCalc
    {
        public static void Calculate(PalettePosItem position, decimal mengeBasisOld)
        {
        }
    }
}
