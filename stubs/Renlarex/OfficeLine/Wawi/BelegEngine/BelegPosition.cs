// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition: a position of a document: article, quantities in its units, bins, bill of materials, origin references.
// Only the members the project reads and writes; they hold what is set.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegPosition
    {
        public Renlarex.OfficeLine.Wawi.Tools.Artikelart Artikelart { get; set; }
        public string Artikelnummer { get; set; } = string.Empty;
        public int AuspraegungsHandle { get; set; }
        public Renlarex.OfficeLine.Shared.ParameterBag Bag { get; set; } = new Renlarex.OfficeLine.Shared.ParameterBag();
        public string BasisMengeneinheit { get; set; } = string.Empty;
        public int BelegHandle { get; set; }
        public string Bezeichnung1 { get; set; } = string.Empty;
        public string Bezeichnung2 { get; set; } = string.Empty;
        public short ChargenPflicht { get; set; }
        public decimal Einzelpreis { get; set; }
        public string Entnahmeverfahren { get; set; } = string.Empty;
        public Renlarex.OfficeLine.Wawi.Tools.Erfassungsart Erfassungsart { get; set; }
        public int Handle { get; set; }
        public int HandleReferenz { get; set; }
        public bool HatChargenPflicht { get; set; }
        public bool HatLagerfuehrung { get; set; }
        public bool HatLagerplatzzuordnung { get; set; }
        public bool HatMehrereVorgangspositionsReferenzen { get; set; }
        public bool HatSeriennummernPflicht { get; set; }
        public bool IstEinzelpreisManuell { get; set; }
        public Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection Lagerplatz { get; set; } = new Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection();
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
        public short MengeBasisNks { get; set; }
        public short MengeLagerNks { get; set; }
        public short Mengenart { get; set; }
        public string Mengeneinheit { get; set; } = string.Empty;
        public int Preiseinheit { get; set; }
        public int Preisquotient { get; set; }
        public int Positionsnummer { get; set; }
        public short SeriennummernPflicht { get; set; }
        public BelegStuecklisteCollection Stueckliste { get; set; } = new BelegStuecklisteCollection();
        public Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp Stuecklistentyp { get; set; }
        public decimal UmrechnungsfaktorLagerME { get; set; }
        public decimal VKRoherloes { get; set; }
        public System.Collections.Generic.List<BelegPositionVerursacher> VerursacherCollection { get; set; } = new System.Collections.Generic.List<BelegPositionVerursacher>();
        public System.Collections.Generic.List<BelegVorgangspositionsReferenz> VorgangspositionsReferenzen { get; set; } = new System.Collections.Generic.List<BelegVorgangspositionsReferenz>();
    }
}
