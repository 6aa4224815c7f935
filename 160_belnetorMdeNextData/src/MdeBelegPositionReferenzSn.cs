/*
 * Maps a row of abaMdeBelegePositionenReferenzSn, keyed by eight properties from Mandant to
 * ReferenzBelPosStID, with a required Seriennummer plus optional MdeFehler text, Verfallsdatum and
 * Tag.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegePositionenReferenzSn")]
    public class MdeBelegPositionReferenzSn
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
        public int MdeBelPosSnID { get; set; }
        [Key]
        public int ReferenzBelPosID { get; set; }
        [Key]
        public string MachineID { get; set; } = "";
        public string Seriennummer { get; set; } = "";
        public string? MdeFehler { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public string? Tag { get; set; }
        /// <summary>
        /// ReferenzBelPosStID is declared after the data fields, but it also carries Key and is
        /// part of the composite key.
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }

        public MdeBelegPositionReferenzSn Clone()
        {
            return (MdeBelegPositionReferenzSn)MemberwiseClone();
        }
    }
}
