// Stand-in for the Renlarex host: a position of a sales plan (Renlarex.OfficeLine.Wawi.Absatzplanung.PlanPosition):
// article, variant, date of its interval and the planned base quantity; Plan.Save writes it.
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.Absatzplanung
{
    public class PlanPosition
    {
        public int PlanPositionHandle { get; set; }
        public int PlanHandle { get; set; }
        public IntervallArten IntervallArt { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungHandle { get; set; }
        public string Artikelgruppe { get; set; }
        public DateTime Datum { get; set; }
        public decimal MengeBasis0 { get; set; }
        public decimal MengeBasis1 { get; set; }
        public string BenutzerErstellt { get; set; }
        public DateTime DatumErstellt { get; set; }
        public string BenutzerGeaendert { get; set; }
        public DateTime DatumGeaendert { get; set; }

        /// <summary>A new position of a plan with interval <paramref name="intervallArt"/>.</summary>
        public bool Initialize(Mandant mandant, IntervallArten intervallArt)
        {
            IntervallArt = intervallArt;
            return mandant != null;
        }
    }
}
