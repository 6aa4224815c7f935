/*
 * Keeps the charges of a palette position as a list and merges entries whose charge names match
 * when case is ignored, adding up their quantities. Merge stores clones of new charges, and the
 * collection-level Merge maps shared charge positions into this type first. Export to a shared
 * ChargePositionItemCollection and to display text groups by exact charge name, sums quantities
 * and leaves out zero quantities, unless empty charges are requested for the text.
 */
using System.Collections.Generic;
using System.Linq;
using System.Globalization;

namespace belnetor.RENROZO.Paletten
{
    public class PalettePosChargeItemCollection : System.Collections.Generic.List<PalettePosChargeItem>
    {
        public void Merge(PalettePosChargeItem charge)
        {
            // Names are matched through ToLower with the current culture, so "a1" and "A1" merge;
            // a null Charge on either side throws.
            var item = this.FirstOrDefault(c => c.Charge.ToLower() == charge.Charge.ToLower());
            if (item == null)
            {
                // A clone is stored so that later additions to Menge do not change the caller's
                // object.
                this.Add(charge.Clone());
            }
            else
            {
                // Only the quantity is accumulated; every other field of the existing entry stays
                // as it was.
                item.Menge += charge.Menge;                
            }
        }

        public void Merge(belnetor.Shared.ChargePositionItemCollection chargen)
        {
            foreach (var charge in chargen)
                this.Merge(new PalettePosChargeItem { Charge = charge.Charge, Menge = charge.Menge });
        }

        public PalettePosChargeItemCollection Clone()
        {
            var result = new PalettePosChargeItemCollection();
            foreach (var charge in this)
                result.Add(charge.Clone());
            return result;
        }

        public belnetor.Shared.ChargePositionItemCollection ToChargePositionItemCollection()
        {
            var chargenCol = new belnetor.Shared.ChargePositionItemCollection();
            // This grouping is case-sensitive, unlike Merge. Zero quantities are filtered per item
            // before summing, so "A" 3 plus "A" 0 gives A = 3, while "A" 5 plus "A" −5 still
            // yields an entry with 0.
            foreach (var chargeGroup in this.Where(c => c.Menge != 0).GroupBy(c => c.Charge))
            {
                chargenCol.Add(new belnetor.Shared.ChargePositionItem { Charge = chargeGroup.Key, Menge = chargeGroup.Sum(c => c.Menge) });
            }
            return chargenCol;
        }

        public string ToChargenText(bool includeEmptyChargen, bool useCurrentCulture)
        {
            var chargen = new List<string>();
            foreach (var chGroup in this.Where(c => includeEmptyChargen || c.Menge != 0).GroupBy(c => c.Charge))
            {
                var chMenge = chGroup.Sum(c => c.Menge);

                // A whole-number sum is printed as an integer, so 5.00 gives "L1 (5)"; 2.5 gives
                // "L1 (2.5)" with the invariant culture, or "L1 (2,5)" under a culture such as
                // German.
                if (System.Math.Floor(chMenge) == chMenge)
                {
                    chargen.Add(string.Format("{0} ({1})", chGroup.Key, (int)chMenge));
                }
                else
                {
                    chargen.Add(useCurrentCulture
                        ? chGroup.Key + " (" + chMenge.ToString(CultureInfo.CurrentCulture) + ")"
                        : chGroup.Key + " (" + chMenge.ToString(CultureInfo.InvariantCulture) + ")");
                }
            }

            // Entries are joined by ";" with no spaces, and an empty collection gives an empty
            // string.
            var chargenText = string.Join(";", chargen);
            return chargenText;
        }
    }
}
