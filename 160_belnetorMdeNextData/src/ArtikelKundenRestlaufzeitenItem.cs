/*
 * Row of abaArtikelKundenRestlaufzeiten keyed by Artikelnummer, Kundengruppe, Kundennummer,
 * Artikelgruppe and Mandant, carrying an optional MinRestlaufzeit and a RestlaufzeitModus; Clone
 * returns a shallow copy.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaArtikelKundenRestlaufzeiten")]
    public class ArtikelKundenRestlaufzeitenItem
    {
		/// <summary>
		/// The four string key parts start as empty strings, so unset parts are empty rather than
		/// null.
		/// </summary>
		[belnetor.Data.KeyAttribute()]
		public string Artikelnummer { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public string Kundengruppe { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public string Kundennummer { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public string Artikelgruppe { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }

		public Int32? MinRestlaufzeit { get; set; }
        public Int16 RestlaufzeitModus { get; set; }

        public ArtikelKundenRestlaufzeitenItem Clone()
        {
            return (ArtikelKundenRestlaufzeitenItem)(this.MemberwiseClone());
        }
    }
}
