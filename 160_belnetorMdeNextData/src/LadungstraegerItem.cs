/*
 * Maps a row of the abaLadungstraeger table, keyed by Mandant, Ladungstraeger and Typ together,
 * and extends UserDefinedFieldEntityBase with the class name "Ladungstraeger", the same string
 * given to the table attribute; Clone returns a shallow copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaLadungstraeger", "Ladungstraeger")]
    public class LadungstraegerItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Ladungstraeger";

        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Ladungstraeger { get; set; } = "";
        
        public string? Bezeichnung { get; set; }
        
        public string? Matchcode { get; set; }
        
        public decimal? Laenge { get; set; }
        public decimal? Breite { get; set; }
        public decimal? Hoehe { get; set; }

        public decimal? Gewicht { get; set; }
        public decimal? Lademeter { get; set; }

        public string? Artikelnummer { get; set; }
        
        public short? Aktiv { get; set; }

        /// <summary>
        /// Typ is the third key part, so rows sharing Mandant and Ladungstraeger are told apart by
        /// their Typ.
        /// </summary>
        [Key]
        public short Typ { get; set; }

        public LadungstraegerItem Clone()
        {
            return (LadungstraegerItem)MemberwiseClone();
        }
    }
}
