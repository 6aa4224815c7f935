namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport
{
    /// <summary>
    /// abaPalettenEtiketten.VerarbeitungModus as flags; TableImportData maps the old column
    /// VerarbeitungMode 0/1/2 to 1/2/4 (create unit, book unit, print unit).
    /// </summary>
    [System.Flags]
    public enum TableImportVerarbeitungMode : short
    {
        Keine = 0,
        Palette = 1,
        Buchung = 2,
        Print = 4
    }
}
