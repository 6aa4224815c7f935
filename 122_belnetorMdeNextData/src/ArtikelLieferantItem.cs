/*
 * Maps one row of ELBELORArtikelLieferant. The four Key-marked properties, Lieferant,
 * Artikelnummer, Mandant and AuspraegungID, identify the row. The other properties carry
 * Bestellnummer, descriptions, quantity, unit, conversion and price values, most of them nullable.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("ELBELORArtikelLieferant", "ArtikelLieferant")]
    public class ArtikelLieferantItem : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Same string as the second argument of the table attribute above.
        /// </summary>
        public override string UserDefinedFieldsClassName => "ArtikelLieferant";

        [Key]
        public string Lieferant { get; set; }
        [Key]
        public string Artikelnummer { get; set; }
        [Key]
        public short Mandant { get; set; }
        [Key]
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

        /// <summary>
        /// MemberwiseClone gives a shallow copy; every property here is a value type or a string,
        /// so changing the copy leaves the original as it was.
        /// </summary>
        public ArtikelLieferantItem Clone() => (ArtikelLieferantItem)MemberwiseClone();
    }
}
