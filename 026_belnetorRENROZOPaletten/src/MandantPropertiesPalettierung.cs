namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Company properties (ELBELORMandanten.Eigenschaft) of palletising. The numbers are those the VB pallet code
    /// (015 abaManPropPalettierung, 019) reads; NVE_ID_FORMAT, SHOW_NVE_WITH_PLACE_HOLDER and
    /// SERIENNR_FREIGABE_STATUS_INITIAL are named by no code with a number and take free ones.
    /// </summary>
    public enum MandantPropertiesPalettierung
    {
        MAN_PROP_BETRIEBSNUMMER = 250203920,
        MAN_PROP_NVE_RESERVEZIFFER = 250203938,
        MAN_PROP_CHARGEN_FREIGABE_STATUS_INITIAL = 250203970,
        MAN_PROP_NVE_ID_FORMAT = 250203990,
        MAN_PROP_SHOW_NVE_WITH_PLACE_HOLDER = 250203991,
        MAN_PROP_SERIENNR_FREIGABE_STATUS_INITIAL = 250203992
    }

    /// <summary>
    /// Company properties read by number.
    /// </summary>
    public static class MandantProperty
    {
        /// <summary>machine number of the workplace (151 EtikettenJob reads it)</summary>
        public const int MaschinenNr = 250203958;
    }
}
