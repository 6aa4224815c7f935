// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions: helpers of the stock engine.
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public static class BasicFunctions
    {
        /// <summary>Appends a copy of every stock place line of <paramref name="source"/> to <paramref name="target"/>.</summary>
        public static void CopyValuesCollectionLagerplatz(LagerPositionCollection source, LagerPositionCollection target)
        {
            foreach (var l in source)
            {
                var copy = new LagerPosition();
                CopyValuesLagerPosition(l, copy);
                target.Add(copy);
            }
        }

        /// <summary>Copies bin, quantities, text, batches and serial numbers (as new entries) from one position to another.</summary>
        public static void CopyValuesLagerPosition(LagerPosition source, LagerPosition target)
        {
            target.PlatzHandle = source.PlatzHandle;
            target.Kurzbezeichnung = source.Kurzbezeichnung;
            target.Menge = source.Menge;
            target.MengeBasis = source.MengeBasis;
            target.Text = source.Text;
            target.ChargenCollection = new ChargenEintragCollection();
            if (source.ChargenCollection != null) foreach (var c in source.ChargenCollection) target.ChargenCollection.Add(c.Clone());
            target.SeriennummernEintraege = new SeriennummernEintragCollection();
            if (source.SeriennummernEintraege != null) foreach (var s in source.SeriennummernEintraege) target.SeriennummernEintraege.Add(s.Clone());
        }
    }
}
