namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// The BeforeSave variants are 3 and 4, declared out of numeric order.
    /// </summary>
    public enum KalkulationGewichte : short
    {
        KeineKalkulation = 0,
        KalkUeberBelegPaletten = 1,
        KalkUeberBelegPalettenBeforeSave = 3, 
        KalkUeberStammdaten = 2,
        KalkUeberStammdatenBeforeSave = 4,
        // names of 095: no calculation, from quantities and conversion factors, from the pallet contents
        Ohne = KeineKalkulation,
        BruparMengenErgebnisbasis = KalkUeberStammdaten,
        Palettenmanagement = KalkUeberBelegPaletten
    }
}
