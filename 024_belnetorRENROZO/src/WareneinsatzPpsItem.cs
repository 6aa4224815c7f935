using System;

namespace belnetor.RENROZO
{
    /// <summary>
    /// One queued consumption key for a production document. In the data class, VerarbeitetStatus 0
    /// or NULL means unprocessed and 1 means processed. Processed rows are deleted after 14 days.
    /// </summary>
    public class WareneinsatzPpsItem
    {
        /// <summary>
        ///     Primary Key (Fortlaufende Nr)
        /// </summary>
        public int ID { get; set; }
        /// <summary>
        ///     Mandanten Nr
        /// </summary>
        public short Mandant { get; set; }
        /// <summary>
        ///     Bel Nr zu dem Wareneinsatz
        /// </summary>
        public int BelID { get; set; }
        /// <summary>
        ///     Typ auf den der Wareneinsatz in PPS gebucht werden soll
        /// </summary>
        public WareneinsatzPpsType WareneinsatzPpsType { get; set; }
        /// <summary>
        ///     Wert des Typen
        /// </summary>
        public string KeyValue { get; set; }
        /// <summary>
        ///     Datum wann dies erstellt wurde
        /// </summary>
        public DateTime? ErstelltDatum { get; set; }
        /// <summary>
        ///     Datum wann es verarbeitet wurde
        /// </summary>
        public DateTime? VerarbeitetDatum { get; set; }
        /// <summary>
        ///     Status wann es verarbeitet wurde
        /// </summary>
        public short VerarbeitetStatus { get; set; }
    }
}
