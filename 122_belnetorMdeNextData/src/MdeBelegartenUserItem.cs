/*
 * Represents a row of abaMdeBelegartenUser keyed by Mandant, Kennzeichen, UserName and
 * Arbeitsplatz, with SecurityLevel and Aktiv as plain shorts and no conversion.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegartenUser")]
    public class MdeBelegartenUserItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Kennzeichen { get; set; }
        [Key]
        public string UserName { get; set; }
        [Key]
        public string Arbeitsplatz { get; set; }
        public short SecurityLevel { get; set; }
        public short Aktiv { get; set; }

        public MdeBelegartenUserItem Clone() => (MdeBelegartenUserItem)MemberwiseClone();
    }
}
