// Stand-in for the Renlarex host: what changed on an article position in the data service (proxy)
// (Renlarex.OfficeLine.Wawi.BelegProxyEngine.Positionsaenderung).
namespace Renlarex.OfficeLine.Wawi.BelegProxyEngine
{
    public enum Positionsaenderung
    {
        ArtikelpositionArtikel = 0,
        ArtikelpositionMenge = 1,
        ArtikelpositionMengeneinheit = 2,
        ArtikelpositionPreis = 3,
        // names of the extended price entry (058): another article set, a field of the article changed
        Artikelwechsel = ArtikelpositionArtikel,
        Artikelaenderung = 4
    }
}
