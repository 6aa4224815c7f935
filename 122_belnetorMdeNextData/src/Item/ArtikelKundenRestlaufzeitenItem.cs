/*
 * Data holder with five Key-marked string and short properties, among them Artikelnummer,
 * Kundengruppe, Kundennummer and Artikelgruppe, plus a nullable MinRestlaufzeit and a
 * RestlaufzeitModus.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data.Item
{
    public class ArtikelKundenRestlaufzeitenItem
    {
        [Key]
        public short Mandant { get; set; }

        [Key]
        public string Artikelnummer { get; set; }

        [Key]
        public string Kundengruppe { get; set; }

        [Key]
        public string Kundennummer { get; set; }

        /// <summary>
        /// Null means no minimum is stored, which is a different state from 0.
        /// </summary>
        public int? MinRestlaufzeit { get; set; }

        public short RestlaufzeitModus { get; set; }

        [Key]
        public string Artikelgruppe { get; set; }
    }
}
