/*
 * Maps a row of abaMdeBelegeLadungstraeger with a six-part key (Mandant, SessionID, MdeBelID,
 * MachineID, Ladungstraeger, Verursacher) and extends UserDefinedFieldEntityBase under the class
 * name given to the table attribute.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegeLadungstraeger", "MDE-Beleg-Ladungstraeger")]
    public class MdeBelegLadungstraeger : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "MDE-Beleg-Ladungstraeger";

        [Key]
        public short Mandant { get; set; }
        [Key]
        public int SessionID { get; set; }
        [Key]
        public long MdeBelID { get; set; }
        [Key]
        public string MachineID { get; set; } = "";
        [Key]
        public string Ladungstraeger { get; set; } = "";
        [Key]
        public short Verursacher { get; set; }
        /// <summary>
        /// This flag is a nullable bool, not the -1/0 short used elsewhere, so it has no Bool
        /// wrapper.
        /// </summary>
        public bool? IstHauptLadungstraeger { get; set; }
        public int? Anzahl { get; set; }
        public decimal? Gewicht { get; set; }

        public MdeBelegLadungstraeger Clone()
        {
            return (MdeBelegLadungstraeger)MemberwiseClone();
        }

    }
}
