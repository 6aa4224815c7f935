namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport
{
    /// <summary>
    /// abaPalettenEtiketten.MengeMode: the unit the row's quantity is given in (see
    /// TableImportItem.GetMengenart).
    /// </summary>
    public enum TableImportMengeMode : short
    {
        Handelseinheit = 0,
        Verbrauchereinheit = 1,
        Basis = 2,
        Handel = 3,
        Verpackung = 4,
        Lager = 5
    }
}
