/*
 * Plain data object for one supplier's purchasing data for an article variant. It is identified by
 * Lieferant, Artikelnummer, Mandant and AuspraegungID. Unlike ArtikelItem it carries no table or
 * key attributes. Quantities, factors, prices and the discount are nullable, so an absent value
 * stays null rather than zero.
 */
using belnetor.Extensions.Data;


namespace belnetor.Mde.Next.Data
{
    public class ELBELORArtikelLieferant
    {
        public string Lieferant { get; set; }
        public string Artikelnummer { get; set; }
        public short Mandant { get; set; }

        public int AuspraegungID { get; set; }

        public string Bestellnummer { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public decimal? Mindestbestellmenge { get; set; }
        public string Einkaufsmengeneinheit { get; set; }
        public string MengenberechnungEK { get; set; }
        public short? DezimalstellenEK { get; set; }
        public decimal? UmrechnungsfaktorEK { get; set; }
        public decimal? UmrechnungsfaktorVPEK { get; set; }
        public short? PreiseinheitEK { get; set; }
        public short? Wiederbeschaffungszeit { get; set; }
        public decimal? Einzelpreis { get; set; }
        public decimal? Rabattsatz { get; set; }
    }
}
