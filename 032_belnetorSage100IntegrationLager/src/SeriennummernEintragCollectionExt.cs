/*
 * Extension methods for a collection of serial number entries that compare two collections, add
 * entries while refusing duplicates, and copy the numbers into a
 * SeriennummerPositionItemCollection.
 */
using belnetor.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Linq;

namespace belnetor.Sage100.Integration.Lager
{
    public static class SeriennummernEintragCollectionExt
    {
        /// <summary>
        /// A null collection counts as unequal. Otherwise the counts must match and every entry
        /// here needs an equal entry in the other collection, so order does not matter.
        /// </summary>
        public static bool IsEqualTo(this SeriennummernEintragCollection seriennummern, SeriennummernEintragCollection equalTo)
        {
            if (equalTo == null)
                return false;
            if (seriennummern.Count != equalTo.Count)
                return false;
            foreach (var sn in seriennummern)
            {
                if (!equalTo.Any(sn2 => sn2.IsEqualtTo(sn)))
                    return false;
            }
            return true;
        }
        public static void Merge(this SeriennummernEintragCollection seriennummern, SeriennummernEintrag serien)
        {
            // Duplicates are found by comparing lower-cased text, so "SN1" and "sn1" collide and
            // throw InvalidOperationException.
            var doppelt = seriennummern.FirstOrDefault(c =>
                c.Seriennummer.ToLower() == serien.Seriennummer.ToLower());
            if (doppelt != null)
                throw new InvalidOperationException(string.Format(Properties.Resources.ErrorSerienNrDouble, serien.Seriennummer));
            seriennummern.Add(serien);
        }
        public static void Merge(this SeriennummernEintragCollection seriennummern, SeriennummernEintragCollection serienMergeWith)
        {
            // Entries are merged one at a time, so when a duplicate throws, the entries before it
            // stay added.
            serienMergeWith.ForEach(s => seriennummern.Merge(s));
        }
        public static SeriennummerPositionItemCollection ToSeriennummerPositionItemCollection(this SeriennummernEintragCollection serien)
        {
            var r = new SeriennummerPositionItemCollection();
            // Only the serial number text is copied into each new item.
            foreach (var sn in serien)
                r.Add(new SeriennummerPositionItem() { Seriennummer = sn.Seriennummer });
            return r;
        }
    }
}
