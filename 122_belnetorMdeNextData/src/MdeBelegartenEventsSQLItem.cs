/*
 * Maps a row of abaMdeBelegartenEventsSQL keyed by EventID alone. It holds an Event, Priority,
 * Kennzeichen, the SqlAbfrage text with its SqlParameter and SqlAbfrageTyp, Meldung settings and
 * an audio file name.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegartenEventsSQL")]
    public class MdeBelegartenEventsSQLItem
    {
        [Key]
        public int EventID { get; set; }
        public string Matchcode { get; set; }
        public string Event { get; set; }
        public short Priority { get; set; }
        public string Kennzeichen { get; set; }
        public string SqlAbfrage { get; set; }
        public string SqlParameter { get; set; }
        public string SqlAbfrageTyp { get; set; }
        public string Meldung { get; set; }
        public short? MeldungTyp { get; set; }
        public short? MeldungIcon { get; set; }
        public short? MeldungDefaultButton { get; set; }
        public short? MeldungProperty { get; set; }
        /// <summary>
        /// An int, where the other Aktiv columns in these classes are short or short?, and no bool
        /// wrapper converts it.
        /// </summary>
        public int Aktiv { get; set; }
        public string MessageAudioDateiName { get; set; }

        public MdeBelegartenEventsSQLItem Clone() => (MdeBelegartenEventsSQLItem)MemberwiseClone();
    }
}
