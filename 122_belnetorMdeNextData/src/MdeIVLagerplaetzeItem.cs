/*
 * Data holder that SqlTableInstruction ties to abaMdeIVLagerplaetze, with four Key-marked values:
 * Mandant, ZaehllisteID, Jahr and PlatzID. The name Zaehlliste is not part of that key.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeIVLagerplaetze")]
    public class MdeIVLagerplaetzeItem
    {
        [Key]
        public short Mandant { get; set; }

        [Key]
        public int ZaehllisteID { get; set; }

        [Key]
        public short Jahr { get; set; }

        [Key]
        public int PlatzID { get; set; }

        /// <summary>
        /// This text is not Key-marked, so two instances that differ only here carry the same key
        /// values.
        /// </summary>
        public string Zaehlliste { get; set; }

        public MdeIVLagerplaetzeItem Clone()
        {
            return (MdeIVLagerplaetzeItem)this.MemberwiseClone();
        }
    }
}
