/*
 * Maps a row of abaMdeBelegePositionenReferenzCollis keyed by eight properties from Mandant to
 * ReferenzColliID, with optional Charge, Seriennummer, Versandeinheit, Belegjahr, StID, GRAI and
 * Menge.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegePositionenReferenzCollis")]
    public class MdeBelegePositionenReferenzCollisItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public int SessionID { get; set; }
        [Key]
        public long MdeBelID { get; set; }
        [Key]
        public int MdeBelPosID { get; set; }
        [Key]
        public int ReferenzBelPosID { get; set; }
        [Key]
        public string MachineID { get; set; } = "";
        [Key]
        public int ReferenzBelPosStID { get; set; }
        /// <summary>
        /// ReferenzColliID completes the key, so one position reference can hold several rows that
        /// differ only in this value.
        /// </summary>
        [Key]
        public int ReferenzColliID { get; set; }
        /// <summary>
        /// Every non-key column is nullable, so a row can carry nothing but its key.
        /// </summary>
        public string? Charge { get; set; }
        public string? Seriennummer { get; set; }
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public int? StID { get; set; }
        public string? GRAI { get; set; }
        public decimal? Menge { get; set; }

        public MdeBelegePositionenReferenzCollisItem Clone()
        {
            return (MdeBelegePositionenReferenzCollisItem)MemberwiseClone();
        }

    }
}
