/*
 * Maps a row of abaMdeBelegePositionenReferenzPalCollis. All nine properties from Mandant through
 * ReferenzBelPosStID are key parts, which leaves Menge and GRAI as the only non-key data. Clone
 * gives a shallow copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegePositionenReferenzPalCollis")]
    public class MdeBelegPositionReferenzPalColli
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
        public int MdeBelPosPalID { get; set; }
        [Key]
        public int MdeBelPosPalColliID { get; set; }
        [Key]
        public int ReferenzBelPosID { get; set; }
        [Key]
        public string MachineID { get; set; } = "";
        [Key]
        public int ReferenzBelPosStID { get; set; }
        /// <summary>
        /// Menge is nullable, so a row can exist without a quantity.
        /// </summary>
        public decimal? Menge { get; set; }
        public string? GRAI { get; set; }

        public MdeBelegPositionReferenzPalColli Clone()
        {
            return (MdeBelegPositionReferenzPalColli)MemberwiseClone();
        }

    }
}
