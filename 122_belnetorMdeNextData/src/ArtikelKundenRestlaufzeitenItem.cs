/*
 * Maps a row of abaArtikelKundenRestlaufzeiten keyed by five columns: Mandant, Artikelnummer,
 * Kundengruppe, Kundennummer and Artikelgruppe.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    [belnetor.Extensions.Data.SqlTableInstruction("abaArtikelKundenRestlaufzeiten")]
    public class ArtikelKundenRestlaufzeitenItem
    {
        [belnetor.Extensions.Data.Key]
        public Int16 Mandant { get; set; }

        [belnetor.Extensions.Data.Key]
        public string Artikelnummer { get; set; }

        [belnetor.Extensions.Data.Key]
        public string Kundengruppe { get; set; }

        [belnetor.Extensions.Data.Key]
        public string Kundennummer { get; set; }

        /// <summary>
        /// Nullable, so a row may leave MinRestlaufzeit unset, while RestlaufzeitModus always holds
        /// a value.
        /// </summary>
        public Int32? MinRestlaufzeit { get; set; }

        public Int16 RestlaufzeitModus { get; set; }

        /// <summary>
        /// Part of the key even though it is declared after the non-key properties.
        /// </summary>
        [belnetor.Extensions.Data.Key]
        public string Artikelgruppe { get; set; }

        public ArtikelKundenRestlaufzeitenItem Clone()
        {
            return (ArtikelKundenRestlaufzeitenItem)this.MemberwiseClone();
        }
    }
}
