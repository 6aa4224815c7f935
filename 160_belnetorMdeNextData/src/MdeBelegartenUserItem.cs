/*
 * Maps a row of abaMdeBelegartenUser keyed by Mandant, Kennzeichen, UserName and Arbeitsplatz.
 * Each row links a user at one Arbeitsplatz to a Kennzeichen, with an Aktiv value and an optional
 * SecurityLevel.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegartenUser")]
    public class MdeBelegartenUserItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Kennzeichen { get; set; } = "";
        [Key]
        public string UserName { get; set; } = "";
        [Key]
        public string Arbeitsplatz { get; set; } = "";
        public short Aktiv { get; set; }
        public short? SecurityLevel { get; set; }

        public MdeBelegartenUserItem Clone()
        {
            return (MdeBelegartenUserItem)MemberwiseClone();
        }
    }
}
