namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// None is 0, so an unset value never selects Overwrite.
    /// </summary>
    public enum LogopackImportVorhandenePalette
    {
        None = 0,
        Overwrite = 1,
        // name of 094 (applicator import)
        Aktualisieren = Overwrite
    }
}
