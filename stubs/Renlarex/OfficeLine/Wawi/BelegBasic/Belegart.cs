// Stand-in for the Renlarex host: a document type, a row of KHKVKBelegarten / KHKEKBelegarten (Renlarex.OfficeLine.Wawi.BelegBasic.Belegart).
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public class Belegart
    {
        public Erfassungsart Erfassungsart { get; set; }
        public string Kennzeichen { get; set; }
        /// <summary>Sign of the document type in the revenue statistics (1, -1 for credit notes, 0 none).</summary>
        public short StatistikUmsatzWirkung { get; set; }
        public string Bezeichnung { get; set; }
        public string BezeichnungReport { get; set; }
        public bool Initialbeleg { get; set; }
        public string Nummernkreis { get; set; }
        public bool FibuUebergabe { get; set; }
        public short VKProjekt { get; set; }
        public bool Lagerbuchung { get; set; }
        public short LagerbuchungWirkung { get; set; }
        public short GleichgewichtsStatistik { get; set; }
        public bool GleichgewichtsStatistikBestellt { get; set; }
        public short GleichgewichtsStatistikBestelltWirkung { get; set; }
        public bool GleichgewichtsStatistikGeliefert { get; set; }
        public short GleichgewichtsStatistikGeliefertWirkung { get; set; }
        public bool GleichgewichtsStatistikBerechnet { get; set; }
        public short GleichgewichtsStatistikBerechnetWirkung { get; set; }
        public bool GleichgewichtsStatistikRetour { get; set; }
        public bool GleichgewichtsStatistikKommissionGeliefert { get; set; }
    }
}
