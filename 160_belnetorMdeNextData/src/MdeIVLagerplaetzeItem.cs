/*
 * Maps a row of abaMdeIVLagerplaetze keyed by Mandant, ZaehllisteID, Jahr and PlatzID, with the
 * Zaehlliste text as its only non-key column.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeIVLagerplaetze")]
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
        public string? Zaehlliste { get; set; }

        public MdeIVLagerplaetzeItem Clone()
        {
            return (MdeIVLagerplaetzeItem)MemberwiseClone();
        }
    }
}
