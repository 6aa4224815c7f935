/*
 * Stores one Seriennummer under a document position as a row of abaMdeBelegePositionenReferenzSn,
 * with MdeFehler, Verfallsdatum and Tag. It is keyed by Mandant, MachineID, SessionID, MdeBelID,
 * MdeBelPosID, MdeBelPosSnID, ReferenzBelPosID and ReferenzBelPosStID.
 */
using System;
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegePositionenReferenzSn")]
    public class MdeBelegPositionReferenzSn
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
        public int MdeBelPosSnID { get; set; }
        [Key]
        public int ReferenzBelPosID { get; set; }
        public string Seriennummer { get; set; }
        public string MdeFehler { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public string Tag { get; set; }

        /// <summary>
        /// Declared after the non-key properties, yet still the eighth part of the key.
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }
        public MdeBelegPositionReferenzSn Clone() => (MdeBelegPositionReferenzSn)MemberwiseClone();
    }
}
