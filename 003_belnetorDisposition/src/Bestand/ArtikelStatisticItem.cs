/*
 * Article key plus PlanOffenVergangenheit, as read from abaDisArtikelStatistik by
 * LagerbestandZukunft.
 */
namespace belnetor.Disposition.Bestand
{
    class ArtikelStatisticItem : ArtikelKeyItem
    {
        public decimal PlanOffenVergangenheit { get; set; }
    }
}
