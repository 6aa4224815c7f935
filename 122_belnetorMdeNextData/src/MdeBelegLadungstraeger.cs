/*
 * Links one Ladungstraeger to the MdeBelID of a Mandant, MachineID and SessionID in a row of
 * abaMdeBelegeLadungstraeger. Verursacher is also part of the key, and Anzahl and Gewicht are
 * optional.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegeLadungstraeger")]
    public class MdeBelegLadungstraeger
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
        public string Ladungstraeger { get; set; }
        [Key]
        public short Verursacher { get; set; }
        public int? Anzahl { get; set; }
        public decimal? Gewicht { get; set; }
        /// <summary>
        /// A bool property, not the -1/0 short flag the other classes use.
        /// </summary>
        public bool IstHauptLadungstraeger { get; set; }

        public MdeBelegLadungstraeger Clone() => (MdeBelegLadungstraeger)base.MemberwiseClone();
    }

}
