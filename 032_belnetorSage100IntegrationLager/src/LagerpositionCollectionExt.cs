/*
 * Extension methods on a LagerPositionCollection that set every position to zero, filter out
 * positions without a base quantity, and convert the positions to MengePositionItem form.
 */
using belnetor.Shared;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System.Linq;

namespace belnetor.Sage100.Integration.Lager
{
    public static class LagerpositionCollectionExt
    {
        /// <summary>
        /// Setzte den wert jeder Lagerposition auf null
        /// </summary>
        public static void ResetMenge(this LagerPositionCollection col)
        {
            // Each position keeps its place but loses its quantities, batches and serial numbers;
            // the batch and serial collections are replaced by new empty ones.
            col.ToList().ForEach(l =>
            {
                l.Menge = 0;
                l.MengeBasis = 0;
                l.ChargenCollection = new ChargenEintragCollection();
                l.SeriennummernEintraege = new SeriennummernEintragCollection();
            });
        }
        /// <summary>
        /// Returns a new collection holding the positions whose base quantity is not 0, negative
        /// ones included; the source collection stays unchanged.
        /// </summary>
        public static LagerPositionCollection ClearZeroPositions(this LagerPositionCollection col)
        {
            var r = new LagerPositionCollection();
            foreach (var p in col.Where(p => p.MengeBasis != 0))
                r.Add(p);
            return r;
        }
        ///<summary>
        /// konvertiert in einen MengePositionItemCollection
        /// </summary>
        public static MengePositionItemCollection ToMengenPositionCollection(this LagerPositionCollection col)
        {
            var r = new MengePositionItemCollection();
            r.AddRange(col.Select(p => p.ToMengePositionItem()));
            return r;
        }
    }
}
