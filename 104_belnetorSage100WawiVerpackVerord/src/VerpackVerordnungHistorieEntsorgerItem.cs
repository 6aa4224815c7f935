/*
 * Holds one history row per Entsorger: the linked HistorieID, the Lieferdatum, and the amounts
 * MengeBasis and GesamtpreisInternEW.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert einen Inhaltsstoff-Entsorger-Datensatz.
    /// </summary>
    public class VerpackVerordnungHistorieEntsorgerItem
    {
        public int ID { get; set; }

        public int HistorieID { get; set; }

        public Int16 Mandant { get; set; }

        public string Entsorger { get; set; }

        public DateTime Lieferdatum { get; set; }

        public decimal MengeBasis { get; set; }

        public decimal GesamtpreisInternEW { get; set; }
    }
}
