/*
 * Maps a row of abaMdeBelegartenUserFavoriten keyed by Mandant, Kennzeichen, UserName and Typ, so
 * a user holds at most one row per Typ for each Kennzeichen. Each row carries an optional
 * SortierIndex, Matchcode and Wert.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegartenUserFavoriten")]
    public class MdeBelegartenUserFavoritenItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Kennzeichen { get; set; } = "";
        [Key]
        public string UserName { get; set; } = "";
        [Key]
        public short Typ { get; set; }
        public short? SortierIndex { get; set; }
        public string? Matchcode { get; set; }
        public string? Wert { get; set; }

        public MdeBelegartenUserFavoritenItem Clone()
        {
            return (MdeBelegartenUserFavoritenItem)MemberwiseClone();
        }
    }
}
