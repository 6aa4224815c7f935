/*
 * Maps a row of abaMdeFarben keyed by ID, with an optional numeric FarbeId, a Bezeichnung and a
 * FarbeIdHex string.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeFarben")]
    public class MdeFarbenItemGen
    { 
        [Key]
        public int ID { get; set; }
        public int? FarbeId { get; set; }
        public string Bezeichnung { get; set; }
        public string FarbeIdHex { get; set; }

        public MdeFarbenItemGen Clone() => (MdeFarbenItemGen)MemberwiseClone();
    }
}
