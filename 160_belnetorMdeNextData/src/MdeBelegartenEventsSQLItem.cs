/*
 * Maps a row of abaMdeBelegartenEventsSQL, keyed by EventID. It holds an SQL text with its
 * parameters and type, plus an optional message with type, icon, default button, property and
 * audio file name.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegartenEventsSQL")]
    public class MdeBelegartenEventsSQLItem
    {
        [Key]
        public int EventID { get; set; }
        public string Matchcode { get; set; } = "";
        public string Event { get; set; } = "";
        public short Priority { get; set; }
        public string? SqlAbfrage { get; set; }
        public string? SqlParameter { get; set; }
        public string? SqlAbfrageTyp { get; set; }
        public string? Meldung { get; set; }
        public short? MeldungTyp { get; set; }
        public short? MeldungIcon { get; set; }
        public short? MeldungDefaultButton { get; set; }
        public short? MeldungProperty { get; set; }
        public int Aktiv { get; set; }
        public string? MessageAudioDateiName { get; set; }
        /// <summary>
        /// Kennzeichen is declared nullable but initialized to the empty string, so a new instance
        /// holds "" until null is assigned.
        /// </summary>
        public string? Kennzeichen { get; set; } = "";

        public MdeBelegartenEventsSQLItem Clone()
        {
            return (MdeBelegartenEventsSQLItem)MemberwiseClone();
        }
    }
}
