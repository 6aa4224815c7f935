// Stand-in for the Renlarex host: a parts-list line of a document position (Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste).
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegStueckliste
    {
        public BelegStueckliste Parent { get; set; }
        public int Handle { get; set; }
        public int BelegHandle { get; set; }
        public int VorgangspositionStuecklisteHandle { get; set; }
        public decimal MengeFaktor { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungsHandle { get; set; }
        public decimal Einzelpreis { get; set; }
        public bool IstEinzelpreisManuell { get; set; }
        public decimal MengeBasis { get; set; }
        public short MengeBasisNks { get; set; } = 3;
        public int ProjektEKPreisPositionsHandle { get; set; }
        public Stuecklistentyp Stuecklistentyp { get; set; }
        public LagerPositionCollection Lagerplatz { get; set; }
        public BelegStuecklisteCollection Stuecklisten { get; set; }
        public ParameterBag GARRITIXProperties { get; } = new ParameterBag();
    }
}
