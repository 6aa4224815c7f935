using belnetor.Shared.FromSage;

namespace belnetor.OfficeLine.Wawi.Reservierungen.Mde.Helpers
{
    /// <summary>
    /// Batch duty of an article or document position as the Short the positions carry (ELBELORArtikel.Chargenpflicht,
    /// values of ArtikelChargenPflicht): none, or batches that must be booked against stock.
    /// </summary>
    public static class Chargenpflicht
    {
        public const short keine = (short)ArtikelChargenPflicht.KeinePflicht;
        public const short muss = (short)ArtikelChargenPflicht.MitBestand;
    }
}
