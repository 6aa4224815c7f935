/*
 * Extension methods that copy, reset, combine and intersect stock positions and their charge and
 * serial-number lists, and that convert a position into a MengePositionItem. Merge matches
 * positions by PlatzHandle and adds clones rather than the passed objects. Clone gives each copy a
 * new GUID as Kurzbezeichnung. Several methods replace null charge or serial collections with
 * empty ones on the instance they receive, and GetIntersection rewrites its first argument in
 * place.
 */
using belnetor.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Linq;

namespace belnetor.Sage100.Integration.Lager
{
    public static class LagerpositionExt
    {
        public static LagerPosition Clone(this LagerPosition lagerPos)
        {

            // Side effect: null collections on the source are replaced with empty ones, so the
            // copy always receives non-null lists.
            if (lagerPos.ChargenCollection == null) lagerPos.ChargenCollection = new ChargenEintragCollection();
            if (lagerPos.SeriennummernEintraege == null) lagerPos.SeriennummernEintraege = new SeriennummernEintragCollection();
            // Kurzbezeichnung is not copied; every clone gets a fresh GUID string, so two clones
            // of one position never share it.
            return new LagerPosition()
            {
                PlatzHandle = lagerPos.PlatzHandle,
                Kurzbezeichnung = Guid.NewGuid().ToString(),
                Menge = lagerPos.Menge,
                MengeBasis = lagerPos.MengeBasis,
                ChargenCollection = lagerPos.ChargenCollection?.Clone(),
                SeriennummernEintraege = lagerPos.SeriennummernEintraege?.Clone(),
            };
        }

        public static LagerPositionCollection Clone(this LagerPositionCollection col)
        {
            var ret = new LagerPositionCollection();
            // A null collection yields an empty result rather than null.
            if (col == null) return ret;

            foreach (LagerPosition lpos in col)
            {
                ret.Add(lpos.Clone());
            }

            return ret;
        }

        /// <summary>
        /// Zeroes both quantities and swaps in new empty charge and serial lists, while PlatzHandle
        /// and Kurzbezeichnung stay as they were.
        /// </summary>
        public static void ResetMenge(this LagerPosition lagerPos)
        {
            lagerPos.Menge = 0;
            lagerPos.MengeBasis = 0;
            lagerPos.ChargenCollection = new ChargenEintragCollection();
            lagerPos.SeriennummernEintraege = new SeriennummernEintragCollection();
        }

        public static void Merge ( this LagerPositionCollection lagerPosCol, LagerPositionCollection lposCol)
        {
            foreach (LagerPosition lpos in lposCol) lagerPosCol.Merge(lpos);
        }

        /// <summary>
        /// Positions are matched on PlatzHandle only. A new place gets a clone of lpos, so later
        /// changes to lpos do not alter the collection. An existing place gets both quantities
        /// added (for example 5 + 3 gives 8), and its charge and serial lists are merged into.
        /// </summary>
        public static void Merge(this LagerPositionCollection lagerPosCol, LagerPosition lpos)
        {
            var lp = lagerPosCol.FirstOrDefault(l => l.PlatzHandle == lpos.PlatzHandle);
            if(lp == null)
            {
                lagerPosCol.Add(lpos.Clone());
                return;
            }

            lp.Menge += lpos.Menge;
            lp.MengeBasis += lpos.MengeBasis;
            if (lp.ChargenCollection == null) lp.ChargenCollection = new ChargenEintragCollection();
            lp.ChargenCollection.Merge(lpos.ChargenCollection);
            if (lp.SeriennummernEintraege == null) lp.SeriennummernEintraege = new SeriennummernEintragCollection();
            lp.SeriennummernEintraege.Merge(lpos.SeriennummernEintraege);
        }

        /// <summary>
        /// Positions without a charge list are skipped, and quantities are summed per charge
        /// string, with case-sensitive grouping. For example, position A with X=3 and position B
        /// with X=2 and Y=1 give X=5 and Y=1.
        /// </summary>
        public static ChargenEintragCollection ChargenFlat(this LagerPositionCollection lagerPos)
        {
            var flatChargen =
            from l in lagerPos.Where(l => l.ChargenCollection != null)
            from c in l.ChargenCollection
            group c by c.Charge
                into g
                select new ChargenEintrag
            {
                Charge = g.Key,
                Menge = g.Sum(c => c.Menge),
            };

            var col = new ChargenEintragCollection();
            col.AddRange(flatChargen);

            return col;
        }

        /// <summary>
        /// Shrinks lagerPos to what it shares with lagerPos2 and returns that same mutated
        /// instance. The unit factor MengeBasis/Menge comes from lagerPos, or from lagerPos2 when
        /// the first yields 1 or has a zero quantity. Both quantities first become the minimum of
        /// the two. Then charges and serials, when present, replace MengeBasis with the intersected
        /// total and derive Menge from it.
        /// </summary>
        public static LagerPosition GetIntersection (this LagerPosition lagerPos, LagerPosition lagerPos2)
        {
            decimal einheitenfaktor = 1;
            if(lagerPos.Menge != 0 && lagerPos.MengeBasis != 0) einheitenfaktor = lagerPos.MengeBasis / lagerPos.Menge;
            //wenn einheitenfaktor noch 1 ist, dann versuche es mit Lp. 2
            if (einheitenfaktor == 1 && lagerPos2.Menge != 0 && lagerPos2.MengeBasis != 0) einheitenfaktor = lagerPos2.MengeBasis / lagerPos2.Menge;
            // The factor is taken before this step because the two minima may come from different
            // positions and then no longer form a ratio.
            lagerPos.MengeBasis = Math.Min(lagerPos.MengeBasis, lagerPos2.MengeBasis);
            lagerPos.Menge = Math.Min(lagerPos.Menge, lagerPos2.Menge);

            if (lagerPos.ChargenCollection == null) lagerPos.ChargenCollection = new ChargenEintragCollection();
            if (lagerPos.ChargenCollection.Any())
            {
                lagerPos.ChargenCollection = lagerPos.ChargenCollection.GetIntersection(lagerPos2.ChargenCollection);
                lagerPos.MengeBasis = lagerPos.ChargenCollection.Sum(c => c.Menge);
                // Example: Menge 2 and MengeBasis 24 give a factor of 12; if the shared charges
                // total 12, MengeBasis becomes 12 and Menge becomes 1. Otherwise Menge simply
                // equals MengeBasis.
                if (einheitenfaktor != 0 && einheitenfaktor != 1) lagerPos.Menge = lagerPos.MengeBasis / einheitenfaktor; else lagerPos.Menge = lagerPos.MengeBasis;
            }

            if (lagerPos.SeriennummernEintraege == null) lagerPos.SeriennummernEintraege = new SeriennummernEintragCollection();
            if (lagerPos.SeriennummernEintraege.Any())
            {
                lagerPos.SeriennummernEintraege = lagerPos.SeriennummernEintraege.GetIntersection(lagerPos2.SeriennummernEintraege);
                // Each serial number counts as one base unit. When both charges and serials exist,
                // this overrides the charge-based quantities set above.
                lagerPos.MengeBasis = lagerPos.SeriennummernEintraege.Count();
                if (einheitenfaktor != 0 && einheitenfaktor != 1) lagerPos.Menge = lagerPos.MengeBasis / einheitenfaktor; else lagerPos.Menge = lagerPos.MengeBasis;
            }

            return lagerPos;
        }

        public static MengePositionItem ToMengePositionItem ( this LagerPosition lagerPos)
        {
            return lagerPos.ToMengePositionItem(false, false);
        }

        /// <summary>
        /// Only MengeBasis and PlatzHandle (as LagerPlatzId) are carried over; Menge is not. A
        /// reset flag or a null source list leaves Chargen or Seriennummern unassigned.
        /// </summary>
        public static MengePositionItem ToMengePositionItem(this LagerPosition lagerPos, bool resetChargen, bool resetSerienNr)
        {
            var ret = new MengePositionItem()
            {
                MengeBasis = lagerPos.MengeBasis,
                LagerPlatzId = lagerPos.PlatzHandle,
            };

            if (!resetChargen && lagerPos.ChargenCollection != null) ret.Chargen = lagerPos.ChargenCollection.ToChargePositionItemCollection();
            if(!resetSerienNr && lagerPos.SeriennummernEintraege != null ) ret.Seriennummern = lagerPos.SeriennummernEintraege.ToSeriennummerPositionItemCollection();

            return ret;
        }

    }
}
