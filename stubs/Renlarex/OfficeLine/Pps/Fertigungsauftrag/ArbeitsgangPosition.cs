// Stand-in for the Renlarex host: a resource (work place or worker) of an operation of a production order,
// read from ELBELORPpsFaBelegeAGPositionen (Renlarex.OfficeLine.Pps.Fertigungsauftrag.ArbeitsgangPosition).
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Data;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class ArbeitsgangPosition
    {
        public ArbeitsgangPosition() { }

        internal ArbeitsgangPosition(IGenericReader r)
        {
            ArbeitsgangPositionsHandle = r.GetInt32("BelAGPosID");
            BelegHandle = r.GetInt32("BelID");
            BelegPositionsHandle = r.GetInt32("BelPosID");
            RessourceTypAG = (Renlarex.OfficeLine.Pps.Kapazitaetsplanung.Konstanten.RessourcenListeTypKapazitaetsstellenArten)r.GetInt16("RessourceTypAG");
            RessourceNummerAG = r.GetString("RessourceNummerAg");
            Leistungsgrad = r.GetDecimal("Leistungsgrad");
        }

        public int ArbeitsgangPositionsHandle { get; set; }
        public int BelegHandle { get; set; }
        public int BelegPositionsHandle { get; set; }
        /// <summary>1 machine (work place), 2 person (Konstanten.RessourcenListeTypKapazitaetsstellenArten).</summary>
        public Renlarex.OfficeLine.Pps.Kapazitaetsplanung.Konstanten.RessourcenListeTypKapazitaetsstellenArten RessourceTypAG { get; set; }
        public string RessourceNummerAG { get; set; } = string.Empty;
        public decimal Leistungsgrad { get; set; }
        /// <summary>The capacity bookings of the resource; capacity planning does not book any in the stand-in.</summary>
        public List<object> Belegungen { get; } = new List<object>();
    }
}
