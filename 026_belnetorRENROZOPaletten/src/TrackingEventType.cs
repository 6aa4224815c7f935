namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Values 0-18 are consecutive and Customized is 99, so 19 to 98 are unassigned.
    /// </summary>
    public enum TrackingEventType
    {
        None = 0,
        Lager = 1,
        Produktion = 2,
        InterneFA = 3,
        EKBeleg = 4,
        VKBeleg = 5,
        Inventur = 6,
        Custom = 7,
        ApplicatorImport = 8,
        Kommissionierung = 9,
        InterneKommissionierung = 10,
        Create = 11,
        Mde = 12,
        Konsi = 13,
        Manuell = 14,
        VerbundSetzen = 15,
        VerbundLoeschen = 16,
        CreateIntermandanten = 17,
        Import = 18,
        Customized = 99,
        // names of 095
        Fertigung = Produktion,
        CreatePalette = Create,
        VkKomiAbg = Kommissionierung,
        Beleg = 19,
        MovePalette = 20,
        AfterMovePalette = 21,
        // name of 090: units booked by a production feedback
        RueckmeldungArtikel = Produktion,
        // names of 078
        MDE = Mde,
        ReferenceToInventurDetails = Inventur,
        // names of 097: changes, deactivation and label prints from the shipping-unit master screen
        ChangePalette = Manuell,
        VersandeinheitBearbeitet = Manuell,
        PaletteInaktiv = Manuell,
        Drucken = Manuell
    }
}
