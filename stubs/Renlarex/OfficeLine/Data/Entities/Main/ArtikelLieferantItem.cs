// Stand-in for the Renlarex host: the supplier data of an article, a row of ELBELORArtikelLieferant (Renlarex.OfficeLine.Data.Entities.Main.ArtikelLieferantItem).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelLieferantItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Lieferant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Bestellnummer { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public decimal? Mindestbestellmenge { get; set; }
        public string Einkaufsmengeneinheit { get; set; }
        public short? DezimalstellenEK { get; set; }
        public decimal? UmrechnungsfaktorEK { get; set; }
        public decimal? UmrechnungsfaktorVPEK { get; set; }
        public short? PreiseinheitEK { get; set; }
        public short? Wiederbeschaffungszeit { get; set; }
        public decimal? Einzelpreis { get; set; }
        public decimal? Rabattsatz { get; set; }
        public string BestellnummerValue => Bestellnummer ?? string.Empty;
        public string Bezeichnung1Value => Bezeichnung1 ?? string.Empty;
        public string Bezeichnung2Value => Bezeichnung2 ?? string.Empty;
        public decimal UmrechnungsfaktorEKValue => UmrechnungsfaktorEK ?? 0m;
        public string EinkaufsmengeneinheitValue => Einkaufsmengeneinheit ?? string.Empty;
        public decimal UmrechnungsfaktorVPEKValue => UmrechnungsfaktorVPEK ?? 0m;
        public short DezimalstellenEKValue => DezimalstellenEK ?? 0;
        public short PreiseinheitEKValue => PreiseinheitEK ?? 0;
            // members the availability check (101) reads
        public string MengenberechnungEK { get; set; }
        public short WiederbeschaffungszeitValue => Wiederbeschaffungszeit ?? 0;
}
}
