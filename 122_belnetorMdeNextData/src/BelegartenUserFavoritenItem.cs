/*
 * Maps one per-user favourite row, keyed by ID, with type, sort index, colour, match code and
 * value. IsNew and BelegartBezeichnung live only in memory and are skipped by the SQL mapping.
 * Clone returns a shallow MemberwiseClone copy.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegartenUserFavoriten")]
    public class BelegartenUserFavoritenItem
    {
        [Key]
        public int ID { get; set; }
        public short Mandant { get; set; }
        public string Kennzeichen { get; set; }
        public string UserName { get; set; }
        public FavoritTyp Typ { get; set; }
        public short? SortierIndex { get; set; }
        public string FarbeIdHex { get; set; }
        public string Matchcode { get; set; }
        public string Wert { get; set; }
        [SqlIgnoreProperty]
        public bool IsNew { get; set; }
        [SqlIgnoreProperty]
        public string BelegartBezeichnung { get; set; }

        public BelegartenUserFavoritenItem Clone()
        {
            return (BelegartenUserFavoritenItem) MemberwiseClone();
        }
    }
}
