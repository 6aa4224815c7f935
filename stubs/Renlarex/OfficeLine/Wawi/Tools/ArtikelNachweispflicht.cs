// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.ArtikelNachweispflicht: the flags of
// ELBELORArtikel.Nachweispflicht / Chargenpflicht (bit 2: must be recorded on bookings).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum ArtikelNachweispflicht
    {
        Keine = 0,
        Seriennummer = 2,
        ChargenUndSeriennummer = 2
    }
}
