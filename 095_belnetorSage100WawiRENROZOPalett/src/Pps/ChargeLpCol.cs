/*
 * Collects stock quantities per storage place and batch, keyed by each item's CollectionKey, so
 * that entries with the same place and the same batch (ignoring case) are summed into one. The
 * collection is built from a stock position collection, and it can be filtered down to entries
 * that have a batch, or copied.
 */
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Pps
{
    class ChargeLpCol : Dictionary<string, ChargeLpItem>
    {
        public void Merge(IEnumerable<ChargeLpItem> items)
        {
            foreach (var item in items)
            {
                Merge(item);
            }
        }

        /// <summary>
        /// The first item for a key is stored itself, not a copy, so later merges raise that same
        /// object's Menge; for example, merging 2 and then 3 for key "7:a" leaves one item with 5.
        /// </summary>
        public void Merge(ChargeLpItem item)
        {
            if (!ContainsKey(item.CollectionKey))
            {
                Add(item.CollectionKey, item);
                return;
            }

            this[item.CollectionKey].Menge += item.Menge;
        }

        public decimal TotalMenge { get => Values.Sum(v => v.Menge); }

        public static ChargeLpCol FromLagerpositionCollection(LagerPositionCollection lagerCol)
        {
            var resultCol = new ChargeLpCol();
            foreach(var lagerpos in lagerCol)
            {
                // Any part of the base quantity not covered by batches becomes an entry with an
                // empty batch; for example, 10 with batches of 4 and 3 gives 3 under key "place:".
                // A zero or negative remainder adds nothing.
                decimal menge = lagerpos.MengeBasis;
                foreach (ChargenEintrag charge in lagerpos.ChargenCollection)
                {
                    resultCol.Merge(new ChargeLpItem(lagerpos.PlatzHandle, charge.Menge, charge.Charge));
                    menge -= charge.Menge;
                }
                //menge-mengen ohne chargen
                if (menge > 0)
                {
                    resultCol.Merge(new ChargeLpItem(lagerpos.PlatzHandle, menge, null));
                }
            }

            return resultCol;
        }

        /// <summary>
        /// return merged list of items where a charge is given
        /// </summary>
        public ChargeLpCol GetPositionsWithChargen()
        {
            var r = new ChargeLpCol();

            // The result holds the same item objects as this collection, so a later merge into it
            // changes them here too.
            foreach (var v in Values.Where(v => !string.IsNullOrWhiteSpace(v.Charge)))
            {
                r.Merge(v);
            }

            return r;
        }

        public ChargeLpCol Clone()
        {
            var c = new ChargeLpCol();

            foreach (var v in Values)
            {
                // Entries are the same item objects, not ChargeLpItem.Clone copies, so a change to
                // Menge through either collection shows in both.
                c.Add(v.CollectionKey, v);
            }

            return c;
        }
    }
}
