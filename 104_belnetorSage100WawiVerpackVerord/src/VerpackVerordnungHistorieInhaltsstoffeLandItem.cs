/*
 * Holds one Land row of an Inhaltsstoff history entry, linked through HistorieID and
 * InhaltsstoffID.
 */
using System;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert einen Inhaltsstoff-Land-Historie-Datensatz.
    /// </summary>
    public class VerpackVerordnungHistorieInhaltsstoffeLandItem
    {
        public int ID { get; set; }

        public int HistorieID { get; set; }

        public int InhaltsstoffID { get; set; }

        public Int16? Mandant { get; set; }

        public string Land { get; set; }

        /// <summary>
        /// Defaults to MitStatistik unless a value is assigned.
        /// </summary>
        public StatistikMode StatistikMode { get; set; } = StatistikMode.MitStatistik;
    }
}
