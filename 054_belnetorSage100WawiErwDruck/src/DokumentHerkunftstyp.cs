/*
 * Numbers the kinds of sources a document can come from, starting at 1.
 */
namespace belnetor.Sage100.Wawi.ErwDruck
{
    public enum DokumentHerkunftstyp
    {
        Artikelsammelmappe = 1,
        KundenLieferantensammelmappe = 2,
        Adresssammelmappe = 3,
        PfadPosition = 4,
        PfadBelege = 5,
        PfadPositionCharge = 6,
        Chargensammelmappe = 7,
    }
}
