/*
 * Quantity-collection helpers that take stock out of a single batch, copy a collection item by
 * item, and cut one item down to a requested quantity through its Pull method.
 */
using System;
using System.Linq;
using belnetor.Shared;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions
{
    public static class MengePositionItemCollectionExt
    {
        public static bool CanPullOneCharge(this MengePositionItemCollection aMengePosItemCollection, decimal menge)
        {
            // True only if one batch alone, across all items, holds at least menge; batches are
            // never added together.
            return aMengePosItemCollection.SelectMany(m => m.Chargen).Any(c => c.Menge >= menge);
        }

        public static void PullMengeOneCharge(this MengePositionItemCollection aMengePosItemCollection, decimal menge)
        {
            if (!CanPullOneCharge(aMengePosItemCollection, menge))
                throw new ArgumentOutOfRangeException(String.Format("PullCharge Menge required {0}", menge));

            foreach (MengePositionItem mengePosItem in aMengePosItemCollection)
            {
                if (!mengePosItem.Chargen.Any(x => x.Menge >= menge))
                {
                    continue;
                }

                // Only the first item with a large-enough batch changes: its MengeBasis and its
                // first such batch both drop by menge. For example, with batches 3 and 8 and menge
                // 5, the 8 becomes 3.
                mengePosItem.MengeBasis -= menge;
                var charge = mengePosItem.Chargen.FirstOrDefault(x => x.Menge >= menge);
                if (charge != null)
                    charge.Menge -= menge;
                break;
            }
        }

        public static MengePositionItemCollection Clone(this MengePositionItemCollection aMengePosItemCollection)
        {
            var res = new MengePositionItemCollection();
            // The result is a new collection filled with each item's Clone.
            res.AddRange(aMengePosItemCollection.Select(m => m.Clone()));
            return res;
        }

        /// <summary>Keeps only <paramref name="menge"/> of the item (its first batches), e.g. to reserve that part of it.</summary>
        public static void Peek(this MengePositionItem mengePosItem, decimal menge)
        {
            var part = mengePosItem.Pull(menge);
            mengePosItem.MengeBasis = part.MengeBasis;
            mengePosItem.Chargen = part.Chargen;
            mengePosItem.Seriennummern = part.Seriennummern;
        }
    }
}
