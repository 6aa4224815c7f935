namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// Batch duty of an article (ELBELORArtikel.Chargenpflicht): bit 1 batch numbers are captured,
    /// bit 2 they are kept with the stock.
    /// </summary>
    public enum ArtikelChargenPflicht : short
    {
        KeinePflicht = 0,
        OhneBestand = 1,
        MitBestand = 3
    }

    /// <summary>
    /// Serial-number duty of an article (ELBELORArtikel.Nachweispflicht), the same bits as the
    /// batch duty.
    /// </summary>
    public enum ArtikelSeriennummerPflicht : short
    {
        KeinePflicht = 0,
        OhneBestand = 1,
        MitBestand = 3
    }
}
