namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport
{
    /// <summary>
    /// abaPalettenEtiketten.Status of a row: 0 open (being cleared), 1 imported, 2 failed (TableImportData).
    /// </summary>
    public static class MengeVerbucht
    {
        public const short Clearing = 0;
    }
}
