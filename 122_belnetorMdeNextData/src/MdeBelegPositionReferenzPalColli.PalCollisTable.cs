/*
 * Describes a row of abaMdeBelegePositionenReferenzPalCollis keyed by the document position plus
 * MdeBelPosPalID, MdeBelPosPalColliID, ReferenzBelPosID and ReferenzBelPosStID. It holds an
 * optional Menge and a GRAI, and unlike MdeBelegPositionReferenzColli it has no GetMengeBasis.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegePositionenReferenzPalCollis")]
    public class MdeBelegPositionReferenzPalColli
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string MachineID { get; set; }
        [Key]
        public int SessionID { get; set; }
        [Key]
        public long MdeBelID { get; set; }
        [Key]
        public int MdeBelPosID { get; set; }
        [Key]
        public int MdeBelPosPalID { get; set; }
        [Key]
        public int MdeBelPosPalColliID { get; set; }
        [Key]
        public int ReferenzBelPosID { get; set; }
        public decimal? Menge { get; set; }
        public string GRAI { get; set; }

        /// <summary>
        /// Also marked Key, though declared after the non-key columns, so the key has nine parts.
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }
        public MdeBelegPositionReferenzPalColli Clone() => (MdeBelegPositionReferenzPalColli)MemberwiseClone();
    }
}
