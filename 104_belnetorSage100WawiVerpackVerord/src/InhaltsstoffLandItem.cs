/*
 * Holds one assignment of an Inhaltsstoff to a Land with an optional validity range.
 */
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert einen Inhaltsstoff-Land-Datensatz.
    /// </summary>
    public class InhaltsstoffLandItem
    {
        public int ID { get; set; }

        public Int16 Mandant { get; set; }

        public string Inhaltsstoff { get; set; }

        public string Land { get; set; }

        public DateTime? GueltigVon { get; set; }

        public DateTime? GueltigBis { get; set; }

        /// <summary>
        /// New objects start as MitStatistik unless a loaded or assigned value replaces it.
        /// </summary>
        public StatistikMode StatistikMode { get; set; } = StatistikMode.MitStatistik;
    }
}
