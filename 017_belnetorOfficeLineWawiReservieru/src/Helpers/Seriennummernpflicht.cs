using belnetor.Shared.FromSage;

namespace belnetor.OfficeLine.Wawi.Reservierungen.Mde.Helpers
{
    /// <summary>
    /// Serial-number duty of a capture position as the Short it carries (ELBELORArtikel.Nachweispflicht, values of
    /// ArtikelSeriennummerPflicht).
    /// </summary>
    public static class Seriennummernpflicht
    {
        public const short keine = (short)ArtikelSeriennummerPflicht.KeinePflicht;
    }
}
