/*
 * Maps a row of abaMdeBelegartenArtikel keyed by ID alone. Mandant and Kennzeichen are ordinary
 * columns, so one Kennzeichen can have many rows.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegartenArtikel")]
    public class MdeBelegartenArtikelItem
    {
        public short Mandant { get; set; }
        public string Kennzeichen { get; set; } = "";
        public string? Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        [Key]
        public int ID { get; set; }
        public decimal? Mengenvorschlag { get; set; }
        /// <summary>
        /// Here Aktiv is a nullable int, not a short, and it has no Bool wrapper.
        /// </summary>
        public int? Aktiv { get; set; }

        public MdeBelegartenArtikelItem Clone()
        {
            return (MdeBelegartenArtikelItem)MemberwiseClone();
        }
    }
}
