/*
 * Maps a row of abaMdeBelegartenUserFields keyed by Mandant, Kennzeichen, Class, Field and
 * AnzeigeModus, with Aktiv, Sortierung and AnzahlZeilen as data.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegartenUserFields")]
    public class MdeBelegartenUserFieldsItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Kennzeichen { get; set; } = "";
        [Key]
        public string Class { get; set; } = "";
        [Key]
        public string Field { get; set; } = "";
        public short Aktiv { get; set; }
        public short Sortierung { get; set; }
        /// <summary>
        /// AnzeigeModus is part of the key, so the same Field can appear once for each AnzeigeModus
        /// value.
        /// </summary>
        [Key]
        public short AnzeigeModus { get; set; }
        public short AnzahlZeilen { get; set; }

        public MdeBelegartenUserFieldsItem Clone()
        {
            return (MdeBelegartenUserFieldsItem)MemberwiseClone();
        }

    }
}
