/*
 * Holds one Kontokorrent history row: the linked HistorieID, the Kto with its A0Land and A1Land
 * values, and the amounts MengeBasis and GesamtpreisInternEW.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert eine Verpackungsverordnung Historie Konto.
    /// </summary>
    public class VerpackVerordnungHistorieKtoItem
    {
        public int ID { get; set; }

        public int HistorieID { get; set; }

        public Int16 Mandant { get; set; }

        public string Kto { get; set; }

        public string A0Land { get; set; }

        public string A1Land { get; set; }

        public decimal MengeBasis { get; set; }

        public decimal GesamtpreisInternEW { get; set; }
    }
}
