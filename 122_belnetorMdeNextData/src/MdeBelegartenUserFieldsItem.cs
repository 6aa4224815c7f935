/*
 * Maps a row of abaMdeBelegartenUserFields keyed by Mandant, Kennzeichen, Class and Field, with
 * Aktiv, Sortierung and AnzahlZeilen as plain shorts; Aktiv has no bool wrapper here.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegartenUserFields")]
    public class MdeBelegartenUserFieldsItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Kennzeichen { get; set; }
        [Key]
        public string Class { get; set; }
        [Key]
        public string Field { get; set; }
        public short Aktiv { get; set; }
        public short Sortierung { get; set; }
        public short AnzahlZeilen { get; set; }

        public MdeBelegartenUserFieldsItem Clone() => (MdeBelegartenUserFieldsItem)MemberwiseClone();
    }
}
