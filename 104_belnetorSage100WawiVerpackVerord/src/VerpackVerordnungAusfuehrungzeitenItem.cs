/*
 * Holds one execution-time record: a start time, an optional end time, the duration split into
 * hours, minutes and seconds, and text fields for a memo and an error message.
 */
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert einen Ausführungszeiten-Datensatz.
    /// </summary>
    public class VerpackVerordnungAusfuehrungzeitenItem
    {
        public int ID { get; set; }

        public Int16 Mandant { get; set; }

        public string Bezeichnung { get; set; }

        public DateTime StartZeit { get; set; }

        public DateTime? EndeZeit { get; set; }

        public decimal DauerStd { get; set; }

        public decimal DauerMin { get; set; }

        public decimal DauerSec { get; set; }

        public string Memo { get; set; }

        public string Fehlertext { get; set; }
    }
}
