// Stand-in for the Renlarex host: stock engine helpers (Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions).
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public static class BasicFunctions
    {
        /// <summary>Copies every stock place line of <paramref name="from"/> into <paramref name="to"/>.</summary>
        public static void CopyValuesCollectionLagerplatz(LagerPositionCollection from, LagerPositionCollection to)
        {
            foreach (var l in from) to.Add(new LagerPosition { PlatzHandle = l.PlatzHandle, Menge = l.Menge, MengeBasis = l.MengeBasis });
        }
    }
}
