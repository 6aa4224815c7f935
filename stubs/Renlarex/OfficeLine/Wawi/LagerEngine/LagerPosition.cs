// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition: a quantity on one storage bin
// (PlatzHandle = ELBELORLagerplaetze.PlatzID) with its batches and serial numbers.
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerPosition
    {
        public int PlatzHandle { get; set; }
        /// <summary>The stock row (ELBELORLagerplatzbestaende.BestandsID).</summary>
        public int BestandsHandle { get; set; }
        /// <summary>The bin handle the position had before (015 resets it to 0 for a new document).</summary>
        public int LagerHandleOld { get; set; }
        public string Kurzbezeichnung { get; set; } = string.Empty;
        /// <summary>The long name of the place (097).</summary>
        public string Platzbezeichnung { get; set; } = string.Empty;
        public string Mengeneinheit { get; set; }
        public int PicklistenPositionsHandle { get; set; }
        public int LaufendeNummer { get; set; }
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
        public string Text { get; set; } = string.Empty;
        /// <summary>The article's stock on the bin as read with the position.</summary>
        public decimal Bestand { get; set; }
        /// <summary>The booking writes the stock at once instead of through the batch run.</summary>
        public bool BestandBuchen { get; set; }
        public int LagerbuchungHandle { get; set; }
        public int LagerbuchungHandleNew { get; set; }
        public int RueckmeldungHandle { get; set; }
        public ChargenEintragCollection ChargenCollection { get; set; } = new ChargenEintragCollection();
        public SeriennummernEintragCollection SeriennummernEintraege { get; set; } = new SeriennummernEintragCollection();

        /// <summary>Adds the quantities of <paramref name="other"/> to this position (a batch already here takes the other's
        /// quantity, a new batch or serial number is added as a copy) and returns this position.</summary>
        public LagerPosition Merge(LagerPosition other)
        {
            if (other == null || ReferenceEquals(other, this)) return this;
            Menge += other.Menge;
            MengeBasis += other.MengeBasis;
            if (ChargenCollection == null) ChargenCollection = new ChargenEintragCollection();
            if (other.ChargenCollection != null)
                foreach (var ch in other.ChargenCollection)
                {
                    var hier = ChargenCollection.Find(c => c.Charge == ch.Charge);
                    if (hier != null) hier.Menge += ch.Menge;
                    else ChargenCollection.Add(ch.Clone());
                }
            if (SeriennummernEintraege == null) SeriennummernEintraege = new SeriennummernEintragCollection();
            if (other.SeriennummernEintraege != null)
                foreach (var sn in other.SeriennummernEintraege)
                    if (!SeriennummernEintraege.Exists(s => s.Seriennummer == sn.Seriennummer)) SeriennummernEintraege.Add(sn);
            return this;
        }
    }
}
