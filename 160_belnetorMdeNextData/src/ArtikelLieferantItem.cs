/*
 * Entity for ELBELORArtikelLieferant with user-defined fields, keyed by Mandant, Lieferant,
 * AuspraegungID and Artikelnummer, holding order number, two descriptions, purchase quantity
 * settings, conversion factors, price and discount; Clone returns a shallow MemberwiseClone copy.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("ELBELORArtikelLieferant", "ArtikelLieferant")]
    public class ArtikelLieferantItem : belnetor.Data.UserDefinedFieldEntityBase
    {
		/// <summary>
		/// Returns "ArtikelLieferant", matching the second argument of the table attribute.
		/// </summary>
		public override string UserDefinedFieldsClassName => "ArtikelLieferant";

		[belnetor.Data.KeyAttribute()]
        public Int16 Mandant { get; set; }
		[belnetor.Data.KeyAttribute()]
		public string Lieferant { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
        public Int32 AuspraegungID { get; set; }
		[belnetor.Data.KeyAttribute()]
		public string Artikelnummer { get; set; } = "";

		public string Bestellnummer { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        /// <summary>
        /// Every value from Mindestbestellmenge on is nullable, so callers must handle null before
        /// using a factor, price or decimal count in a calculation.
        /// </summary>
        public Decimal? Mindestbestellmenge { get; set; }
        public string Einkaufsmengeneinheit { get; set; }
        public string MengenberechnungEK { get; set; }
        public Int16? DezimalstellenEK { get; set; }
        public Decimal? UmrechnungsfaktorEK { get; set; }
        public Decimal? UmrechnungsfaktorVPEK { get; set; }
        public Int16? PreiseinheitEK { get; set; }
        public Int16? Wiederbeschaffungszeit { get; set; }
        public Decimal? Einzelpreis { get; set; }
        public Decimal? Rabattsatz { get; set; }

        public ArtikelLieferantItem Clone()
        {
            return (ArtikelLieferantItem)(this.MemberwiseClone());
        }
    }
}
