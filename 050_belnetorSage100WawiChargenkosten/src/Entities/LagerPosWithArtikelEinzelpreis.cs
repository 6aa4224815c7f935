/*
 * Extends LagerPositionWithArtikel with a public EinzelPreis field.
 */
using belnetor.OfficeLine.Integration;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    public class LagerPosWithArtikelEinzelpreis : LagerPositionWithArtikel
    {
        public decimal EinzelPreis;
    }
}
