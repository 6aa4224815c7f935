/*
 * Maps a row of abaMdeGrundlagen keyed by Eigenschaft alone, with a required Bezeichnung and an
 * optional Wert and Typ.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeGrundlagen")]
    public class MdeGrundlagenItem
    {
        [Key]
        public int Eigenschaft { get; set; }
        public string Bezeichnung { get; set; } = "";
        public string? Wert { get; set; }
        public short? Typ { get; set; }

        public MdeGrundlagenItem Clone()
        {
            return (MdeGrundlagenItem)MemberwiseClone();
        }
    }
}
