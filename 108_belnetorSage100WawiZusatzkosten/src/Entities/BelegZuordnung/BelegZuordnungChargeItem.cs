  /*
   * Carries one cost amount for an article batch within a capture, with a booked and a new amount.
   * Its properties map to SQL columns, and Bag is excluded from that mapping. The static Merge
   * methods fold a second list into a first. Items are matched on a key of client, capture,
   * article, variant, batch and cost type. A matching item has its amounts summed; an item with no
   * match is added as a copy.
   */
  using Renlarex.OfficeLine.Shared;
using System;
using Renlarex.Core.Data;
using Convert = System.Convert;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung
{
    public class BelegZuordnungChargeItem
    {
        public BelegZuordnungChargeItem()
        {
            Bag = new ParameterBag();
            // BetragNks starts at 2 unless a caller or loader sets it.
            BetragNks = 2;
        }

        [SqlIgnoreProperty]
        public ParameterBag Bag { get; set; }

        [SqlColumnNameProperty("ID")]
        public int Id { get; set; }

        [SqlColumnNameProperty("ErfassungsID")]
        public int ErfassungsId { get; set; }

        public Int16 Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public string Langtext { get; set; }
        public string Matchcode { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string VariantenText { get; set; }
        public string Kostenart { get; set; }
        public string KostenartBezeichnung { get; set; }
        public decimal? BetragGebucht { get; set; }
        public decimal? BetragNeu { get; set; }
        public Int16 BetragNks { get; set; }
        public Byte[] Timestamp { get; set; }

        public BelegZuordnungChargeItem Clone()
        {
            // MemberwiseClone copies shallowly, so the clone shares the same Bag and Timestamp
            // array instances as the source.
            var clone = (BelegZuordnungChargeItem) MemberwiseClone();
            return clone;
        }

        public static void Merge(IList<BelegZuordnungChargeItem> items, IList<BelegZuordnungChargeItem> otherItems)
        {
            // Each item of otherItems goes through the single-item Merge in turn, so duplicates
            // within otherItems are also summed together.
            otherItems.ForEach(p => Merge(items, p));
        }

        public static void Merge(IList<BelegZuordnungChargeItem> items, BelegZuordnungChargeItem otherItem)
        {
            // The numeric key parts must be equal, and the text parts are compared ignoring case.
            // Two items whose article, batch and cost type differ only in letter case fall
            // together.
            var item = items.FirstOrDefault(c => c.Mandant == otherItem.Mandant
                                                 && c.ErfassungsId == otherItem.ErfassungsId
                                                 && String.Equals(c.Artikelnummer, otherItem.Artikelnummer, StringComparison.InvariantCultureIgnoreCase)
                                                 && c.AuspraegungId == otherItem.AuspraegungId
                                                 && String.Equals(c.Charge, otherItem.Charge, StringComparison.InvariantCultureIgnoreCase)
                                                 && String.Equals(c.Kostenart, otherItem.Kostenart, StringComparison.InvariantCultureIgnoreCase));
            // The list receives a copy, not otherItem itself. Later sums into the list's item
            // therefore leave the caller's otherItem unchanged.
            if (item == null)
                items.Add(otherItem.Clone());
            else
            {
                // A null in otherItem is skipped, and a null target counts as 0. Example: 4.00 +
                // 1.25 gives 5.25.
                if (otherItem.BetragGebucht.HasValue)
                    item.BetragGebucht = item.BetragGebucht.GetValueOrDefault() + otherItem.BetragGebucht;
                if (otherItem.BetragNeu.HasValue)
                    item.BetragNeu = item.BetragNeu.GetValueOrDefault() + otherItem.BetragNeu;
            }
        }
    }
}
