/*
 * Rebuilds a document's article positions into blocks per article group and summarises their
 * conditions. Normal and parts-list articles are grouped by main, parent and article group.
 * GroupPositionen takes them out of the document, wraps each group in a subtotal header and, when
 * matching conditions exist, a footer that lists them. It then appends the blocks after the
 * remaining positions and recalculates the document. Header and footer positions are matched on
 * the same three group fields, so existing ones are reused and stale persisted ones move to
 * PositionenDeleted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Businessobjects;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic.XPrint;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegBasic.AbfHelperService;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using belnetor.Shared.FromSage;
using System.Linq.Expressions;

namespace belnetor.Sage100.Wawi.Konditionen
{
    public static class PosContainer
    {
        #region Public

        /// <summary>
        /// Returns true only if, within every group, each position has the same invoice-effective
        /// and base-effective conditions as the group's first position. Stops at the first
        /// mismatch. A document with no article positions returns true.
        /// </summary>
        public static bool ValidateGrouping(Mandant man, Beleg beleg, bool silence = false)
        {
            KonditionList kond = null;
            foreach (var grouping in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Normalartikel || p.Positionstyp == Positionstyp.Stkl).GroupBy(p => new { p.Hauptartikelgruppe, p.Vaterartikelgruppe, p.Artikelgruppe }))
            {
                // Reset per group, so positions are only compared with positions of their own
                // group.
                kond = null;
                foreach (var pos in grouping)
                {
                    if (kond == null)
                    {
                        kond = KonditionenManager.GetKonditionen(man, pos);
                    }
                    else
                    {
                        if (!kond.IsIdentical(KonditionenManager.GetKonditionen(man, pos)
                            , Constants.KonditionTyp.Rechnungswirksam
                            , Constants.KonditionTyp.BasisWirksam))
                        {
                            return false;
                        }
                    }
                }
            }

            return true;
        }

        public static void GroupPositionen(Mandant man, Beleg beleg)
        {
            var matCols = beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Normalartikel || p.Positionstyp == Positionstyp.Stkl);
            // The groups are built as lists before the loop below removes positions, so they still
            // hold every article. The tuple key sorts by main group, then parent group, then
            // article group.
            var groups = matCols.GroupBy(p => (p.Hauptartikelgruppe, p.Vaterartikelgruppe, p.Artikelgruppe))
                .OrderBy(g => g.Key)
                .ToDictionary(g => g.Key, g => g.ToList());

            //alte Gruppentexte entfernen
            for (int i = beleg.Positionen.Count - 1; i >= 0; i--)
            {
                var pos = beleg.Positionen[i];
                if(pos.Positionstyp == Positionstyp.Stkl || pos.Positionstyp == Positionstyp.Normalartikel)
                {
                    beleg.Positionen.Remove(i);
                    if(pos.Handle > 0) beleg.PositionenDeleted.Add(pos);
                }

                if (!pos.IsKonditionGroupTextPosition()) continue;

                // Only group texts whose group no longer has articles are dropped. Matching ones
                // stay, so GetGroupKopfPos and GetGroupFussPos can find and reuse them.
                if (!groups.Keys.Any(g => g.Hauptartikelgruppe == pos.Hauptartikelgruppe && g.Vaterartikelgruppe == pos.Vaterartikelgruppe &&  g.Artikelgruppe == pos.Artikelgruppe))
                {
                    beleg.Positionen.Remove(i);
                    if (pos.Handle > 0) beleg.PositionenDeleted.Add(pos);
                }
            }

            //Gruppenkopf dranhängen
            foreach (var key in groups.Keys)
            {
                var gKey = new ContainerKey() { Artikelgruppe = key.Artikelgruppe, Hauptartikelgruppe = key.Hauptartikelgruppe, Vaterartikelgruppe = key.Vaterartikelgruppe };
                groups[key].Insert(0, GetGroupKopfPos(beleg, gKey));
                var footPos = GetGroupFussPos(man, beleg, gKey, groups[key]);
                // A null footer means the group has no invoice- or base-effective conditions, so
                // the block gets only a header.
                if (footPos != null) groups[key].Add(footPos);
            }

            //alle Positionen an das Ende hängen
            foreach (var key in groups.Keys)
            {
                foreach (var pos in groups[key])
                {
                    //neu dranhängen falls alt, dann neue zum löschen raushängen
                    beleg.Positionen.Add(pos);
                    // Reused positions, whether articles or existing header and footer texts, must
                    // not stay marked as deleted once they are back in the document.
                    beleg.PositionenDeleted.Remove(pos);
                }
            }
            
            // Totals must be recalculated because the new subtotal positions and the changed order
            // affect them.
            beleg.Calculate(true);
        }

        private class ContainerKey : IComparable
        {            
            public string Hauptartikelgruppe { get; set; }
            public string Vaterartikelgruppe { get; set; }
            public string Artikelgruppe { get; set; }

            /// <summary>
            /// Orders keys by Artikelgruppe only and ignores the other two groups. A null argument
            /// sorts this key after it, and an object of another type throws.
            /// </summary>
            public int CompareTo(Object obj)
            {
                if (obj == null) return 1;

                ContainerKey otherKey = obj as ContainerKey;
                if (otherKey != null)
                    return this.Artikelgruppe.CompareTo(otherKey.Artikelgruppe);
                else
                    throw new ArgumentException();
            }
        }
        #endregion

        #region Helper
       
        /// <summary>
        /// Matches only on Artikelgruppe. It merges each position's conditions by level and
        /// condition ID into a clone of the first one, with amounts and bases summed. Example: two
        /// positions with level 1, ID 5 and Betrag 10 and 15 give one item with Betrag 25. The
        /// query is lazy, so it fetches the conditions again on every enumeration.
        /// </summary>
        public static IEnumerable<Entities.KonditionAbfItem> GetGroupedKonditionen(Mandant man, Beleg beleg, string artikelgruppe)
        {
            var matCols = beleg.Positionen.Where(p => (p.Positionstyp == Positionstyp.Normalartikel || p.Positionstyp == Positionstyp.Stkl) && p.Artikelgruppe == artikelgruppe);
            var qkond = from c_p in matCols
                        from c_k in KonditionenManager.GetKonditionen(man, c_p)
                        select c_k;

            var kond = qkond.GroupBy(k => new { k.Ebene, k.KonditionID })
                .Select(k =>
                    {
                        // Cloned so that summing does not overwrite the condition objects of the
                        // first position.
                        var tmpK = k.First().Clone(true);
                        tmpK.Betrag = k.Sum(a => a.Betrag);
                        tmpK.BetragEW = k.Sum(a => a.BetragEW);
                        tmpK.Basis = k.Sum(a => a.Basis);
                        tmpK.BasisEW = k.Sum(a => a.BasisEW);
                        return tmpK;
                    }
                ).OrderBy(k => k.Ebene).ThenBy(k => k.KonditionID);

            return kond;
        }

        private static BelegPosition GetGroupKopfPos(Beleg beleg, ContainerKey key)
        {
            // An existing header is removed from the document and returned with its text
            // unchanged. GroupPositionen then re-adds it in its new place, which avoids a
            // duplicate entry.
            var pos = beleg.Positionen.Where(p => p.IsKonditionGroupTextKopf()
                && p.Hauptartikelgruppe == key.Hauptartikelgruppe && p.Vaterartikelgruppe == key.Vaterartikelgruppe && p.Artikelgruppe == key.Artikelgruppe).FirstOrDefault();

            if (pos != null)
            {
                beleg.Positionen.Remove(pos);
                return pos;
            }

            pos = new BelegPosition(beleg);
            pos.Initialize(Positionstyp.Zwischensumme);
            pos.Langtext = String.Format("{0} {1}", Properties.Resources.KondCaptionGroupKopf, key.Artikelgruppe);
            pos.Hauptartikelgruppe = key.Hauptartikelgruppe;
            pos.Vaterartikelgruppe = key.Vaterartikelgruppe;
            pos.Artikelgruppe = key.Artikelgruppe;
            return pos;
        }

        private static string GetFussText(Mandant man, List<BelegPosition> positionen)
        {
            var qkond = from c_p in positionen
                        from c_k in KonditionenManager.GetKonditionen(man, c_p)
                        select c_k;

            // GroupBy keeps the order in which keys first appear, so the level and ID sorting
            // carries through to the lines.
            var kond = qkond.OrderBy(k => k.Ebene).ThenBy(k => k.KonditionID)
                .Where(k => k.KonditionTyp == Constants.KonditionTyp.Rechnungswirksam || k.KonditionTyp == Constants.KonditionTyp.BasisWirksam)
                .GroupBy(k => new { k.Ebene, k.KonditionID });

            var retVal = "";
            foreach (var kondItem in kond)
            {
                var k = kondItem.FirstOrDefault();
                if (k == null) continue;

                k = k.Clone(true);
                
                var satz = (Mathematic.Round(k.KonditionSatz ?? 0, (int)(k.DezimalstellenSatz ?? 0))).ToString("##,##0.00") + "% ";
               
                var tmpStr = String.Format("{0}", kondItem.Sum(a => a.Betrag ?? 0));
                // Each line has five spaces, the level right-aligned in three characters, the
                // group name padded to 40, the rate padded to 10, and the summed amount. Example:
                // a rate of 3.456 with 2 decimal places prints as "3.46% ", with separators that
                // depend on the current culture.
                retVal += " ".PadRight(5) + k.Ebene.ToString().PadLeft(3) + "  " +
                    k.BezeichnungGruppe.PadRight(40) + " " +
                    satz.PadRight(10) + " " +
                    tmpStr + "\r\n";
            }

            return retVal;
        }

        /// <summary>
        /// Returns null and drops the footer when GetFussText is blank. An existing persisted
        /// footer then goes to PositionenDeleted. Otherwise the footer text is fully rebuilt from
        /// the caption and the current conditions.
        /// </summary>
        private static BelegPosition GetGroupFussPos(Mandant man, Beleg beleg, ContainerKey key, List<BelegPosition> positionen)
        {
            var pos = beleg.Positionen.Where(p => p.IsKonditionGroupTextFuss()
                && p.Hauptartikelgruppe == key.Hauptartikelgruppe && p.Vaterartikelgruppe == key.Vaterartikelgruppe && p.Artikelgruppe == key.Artikelgruppe).FirstOrDefault();

            if (pos != null)
            {
                // Taken out so that GroupPositionen can append it at the end of its block without
                // it appearing twice.
                beleg.Positionen.Remove(pos);                
            }
            else
            {
                pos = new BelegPosition(beleg);
                pos.Initialize(Positionstyp.Zwischensumme);
                pos.Hauptartikelgruppe = key.Hauptartikelgruppe;
                pos.Vaterartikelgruppe = key.Vaterartikelgruppe;
                pos.Artikelgruppe = key.Artikelgruppe;
            }

            var txtPos = GetFussText(man, positionen);
            if (string.IsNullOrWhiteSpace(txtPos))
            {
                if (pos.Handle > 0) beleg.PositionenDeleted.Add(pos);
                return null;
            }

            pos.Langtext = String.Format("{0}", Properties.Resources.KondCaptionGroupFuss) + "\r\n";
            pos.Langtext += txtPos;

            return pos;
        }
        #endregion
    }
}
