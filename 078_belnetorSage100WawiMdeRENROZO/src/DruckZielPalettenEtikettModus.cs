namespace belnetor.Sage100.Wawi.Mde.RENROZO
{
    /// <summary>
    /// Bits of MdeBelegart.DruckZielPalettenetikettModus: which pallet labels a posted MDE document prints.
    /// </summary>
    [System.Flags]
    public enum DruckZielPalettenEtikettModus : short
    {
        NichtDruecken = 0,
        NeuanlagenAutomatischDrucken = 1,
        EditiertenAutomatischDrucken = 2,
        AbgeschlosseneDrucken = 4,
        BestehendeDrucken = 8,
        AllePalettenDrucken = 16
    }
}
