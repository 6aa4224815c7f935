/*
 * Maps one row of abaMdeBelegartenArtikel, where only ID carries the Key attribute.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegartenArtikel")]
    public class MdeBelegartenArtikelItem
    {
        public short Mandant { get; set; }
        public string Kennzeichen { get; set; }
        public string Artikelnummer { get; set; }
        /// <summary>
        /// Unlike the nullable fields, this is 0 when never set.
        /// </summary>
        public int AuspraegungID { get; set; }
        public decimal? Mengenvorschlag { get; set; }
        public int? Aktiv { get; set; }

        [Key]
        public int ID { get; set; }
    }
}
