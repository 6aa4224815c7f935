/*
 * Maps a row of abaMdeFarben keyed by ID, holding an optional integer FarbeId, a Bezeichnung and a
 * FarbeIdHex string.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeFarben")]
    public class MdeFarbenItemGen
    {
        [Key]
        public int ID { get; set; }
        public int? FarbeId { get; set; }
        public string? Bezeichnung { get; set; }
        public string? FarbeIdHex { get; set; }

        public MdeFarbenItemGen Clone()
        {
            return (MdeFarbenItemGen)MemberwiseClone();
        }
    }
}
