  /*
   * Holds one cost amount tied to a document in a capture, with a booked and a new amount plus
   * article and FA state data. Merge folds a second list into a first. It matches items on client,
   * capture, BelId and cost type, sums the amounts of matches and adds copies for the rest.
   * UpdateFaInfo then copies article and FA fields from another list onto every item that has the
   * same client, capture and BelId. In that step the cost type is not compared, and the amounts
   * are not touched.
   */
  using Renlarex.OfficeLine.Shared;
using System;
using Renlarex.Core.Data;
using Convert = System.Convert;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlTypes;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung
{
    public class BelegZuordnungPpsItem
    {
        public BelegZuordnungPpsItem()
        {
            Bag = new ParameterBag();
            // BetragNks starts at 2 unless it is set later.
            BetragNks = 2;
        }

        [SqlIgnoreProperty]
        public ParameterBag Bag { get; set; }

        [SqlColumnNameProperty("ID")]
        public int Id { get; set; }

        [SqlColumnNameProperty("ErfassungsID")]
        public int ErfassungsId { get; set; }

        public Int16 Mandant { get; set; }

        [SqlColumnNameProperty("BelID")]
        public int BelId { get; set; }

        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Variante { get; set; }
        public string Zusatztext { get; set; }
        public string Matchcode { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string VariantenText { get; set; }
        public bool FaIstBeendet { get; set; }
        public string Kostenart { get; set; }
        public string KostenartBezeichnung { get; set; }
        public decimal? BetragGebucht { get; set; }
        public decimal? BetragNeu { get; set; }
        public Int16 BetragNks { get; set; }
        public Byte[] Timestamp { get; set; }

        public BelegZuordnungPpsItem Clone()
        {
            // The copy is shallow: Bag and the Timestamp array are shared with the source.
            var clone = (BelegZuordnungPpsItem) MemberwiseClone();
            return clone;
        }

        public static void Merge(IList<BelegZuordnungPpsItem> items, IList<BelegZuordnungPpsItem> otherItems)
        {
            // Items are merged one by one, so entries of otherItems that share a key are summed
            // into one target item.
            otherItems.ForEach(p => Merge(items, p));
        }

        public static void Merge(IList<BelegZuordnungPpsItem> items, BelegZuordnungPpsItem otherItem)
        {
            // Unlike the batch variant, the key holds no article or batch. One BelId and cost type
            // form one row, and only the cost type is compared ignoring case.
            var item = items.FirstOrDefault(c => c.Mandant == otherItem.Mandant
                                                 && c.ErfassungsId == otherItem.ErfassungsId
                                                 && c.BelId == otherItem.BelId
                                                 && String.Equals(c.Kostenart, otherItem.Kostenart, StringComparison.InvariantCultureIgnoreCase));
            // A copy is added so later sums do not write into the caller's object.
            if (item == null)
                items.Add(otherItem.Clone());
            else
            {
                // A null amount in otherItem leaves the target as it is. A null target counts as 0,
                // so the amount is taken over. Example: 10.00 + 2.50 gives 12.50.
                if (otherItem.BetragGebucht.HasValue)
                    item.BetragGebucht = item.BetragGebucht.GetValueOrDefault() + otherItem.BetragGebucht;
                if (otherItem.BetragNeu.HasValue)
                    item.BetragNeu = item.BetragNeu.GetValueOrDefault() + otherItem.BetragNeu;
            }
        }

        public static void UpdateFaInfo(IList<BelegZuordnungPpsItem> items, IList<BelegZuordnungPpsItem> otherItems)
        {
            // Each item of otherItems is applied in turn. If two of them share a BelId, the later
            // one's fields win.
            otherItems.ForEach(p => UpdateFaInfo(items, p));
        }

        public static void UpdateFaInfo(IList<BelegZuordnungPpsItem> items, BelegZuordnungPpsItem otherItem)
        {
            // The cost type is not part of this match. Example: for BelId 7 with cost types A and
            // B, one other item updates both rows. An other item with no matching rows changes
            // nothing and is not added.
            var queryItems = items.Where(c => c.Mandant == otherItem.Mandant
                                              && c.ErfassungsId == otherItem.ErfassungsId
                                              && c.BelId == otherItem.BelId);
            queryItems.ForEach(p =>
            {
                // Only these article and FA fields are overwritten. Ids, cost type, amounts,
                // BetragNks and Timestamp stay as they were.
                p.Artikelnummer = otherItem.Artikelnummer;
                p.AuspraegungId = otherItem.AuspraegungId;
                p.Bezeichnung1 = otherItem.Bezeichnung1;
                p.Bezeichnung2 = otherItem.Bezeichnung2;
                p.FaIstBeendet = otherItem.FaIstBeendet;
                p.Matchcode = otherItem.Matchcode;
                p.Variante = otherItem.Variante;
                p.VariantenText = otherItem.VariantenText;
                p.Zusatztext = otherItem.Zusatztext;
            });
        }
    }
}
