// Stand-in for the Renlarex host: a parts-list line of a document position (Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste).
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegStueckliste
    {
        /// <summary>The document position the parts list belongs to.</summary>
        public BelegPosition Parent { get; set; }
        public int Handle { get; set; }
        public int BelegHandle { get; set; }
        public int VorgangspositionStuecklisteHandle { get; set; }
        public decimal MengeFaktor { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungsHandle { get; set; }
        public decimal Einzelpreis { get; set; }
        public short EinzelpreisNks { get; set; } = 2;
        public decimal Gesamtpreis { get; set; }
        public decimal GesamtpreisInternEW { get; set; }
        public int PositionsHandle { get; set; }
        public int Referenz { get; set; }
        public int Sortierung { get; set; }
        public bool IstEinzelpreisManuell { get; set; }
        public decimal MengeBasis { get; set; }
        public short MengeBasisNks { get; set; } = 3;
        public int ProjektEKPreisPositionsHandle { get; set; }
        public Stuecklistentyp Stuecklistentyp { get; set; }
        public LagerPositionCollection Lagerplatz { get; set; }
        public BelegStuecklisteCollection Stuecklisten { get; set; }
        public ParameterBag GARRITIXProperties { get; set; } = new ParameterBag();
        public Renlarex.OfficeLine.Wawi.Tools.Artikelart Artikelart { get; set; }
        public Renlarex.OfficeLine.Shared.ParameterBag Bag { get; set; } = new Renlarex.OfficeLine.Shared.ParameterBag();
        public string Bezeichnung1 { get; set; } = string.Empty;
        public string Bezeichnung2 { get; set; } = string.Empty;
        public short ChargenPflicht { get; set; }
        public string Entnahmeverfahren { get; set; } = string.Empty;
        public Renlarex.OfficeLine.Wawi.Tools.Erfassungsart Erfassungsart { get; set; }
        public int HandleReferenz { get; set; }
        private int? _handleNew;
        public int HandleNew { get => _handleNew ?? Handle; set => _handleNew = value; }
        public int VorgangspositionStuecklisteHandleNeu => VorgangspositionStuecklisteHandle;
        public bool HatChargenPflicht { get; set; }
        public bool HatLagerfuehrung { get; set; }
        public bool HatLagerplatzzuordnung { get; set; }
        public bool HatSeriennummernPflicht { get; set; }
        public short MengeLagerNks { get; set; }
        public string MengeneinheitBasis { get; set; } = string.Empty;
        public int Preiseinheit { get; set; }
        public int Preisquotient { get; set; }
        public decimal Roherloes { get; set; }
        public short SeriennummernPflicht { get; set; }
        public decimal UmrechnungsfaktorLagerME { get; set; }
        // article groups and the loaded base quantity of the component (057)
        public string Artikelgruppe { get; set; } = string.Empty;
        public string Hauptartikelgruppe { get; set; } = string.Empty;
        public string Vaterartikelgruppe { get; set; } = string.Empty;
        private decimal? _mengeBasisLoad;
        public decimal MengeBasisLoad { get => _mengeBasisLoad ?? MengeBasis; set => _mengeBasisLoad = value; }
        // the replenishment time of the component (173 keeps it here)
        public short Kontocode { get; set; }

        /// <summary>Sets the stock places from the bin proposals of the component, as BelegPosition.SetLagerplatzzuordnung (173).</summary>
        public void SetLagerplatzzuordnung()
            => Lagerplatz = BelegPosition.Lagerzuordnen(Parent.Parent.Mandant, Artikelnummer, AuspraegungsHandle, MengeBasis, Parent.Erfassungsart);

        /// <summary>The stock places as loaded, as BelegPosition.LagerplatzLoad (015 resets them).</summary>
        public LagerPositionCollection LagerplatzLoad { get; set; } = new LagerPositionCollection();
    }
}
