using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Shared
{
    /// <summary>
    /// A quantity of an article at one storage place (LagerPlatzId) in the base unit, with the batches
    /// and serial numbers it consists of (belnetor.Data.MengePosition is the same concept on the MDE side).
    /// A serial number counts one base unit. Batch and serial numbers compare without case.
    /// </summary>
    public class MengePositionItem
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public int LagerPlatzId { get; set; }
        public decimal MengeBasis { get; set; }
        public ChargePositionItemCollection Chargen { get; set; } = new ChargePositionItemCollection();
        public SeriennummerPositionItemCollection Seriennummern { get; set; } = new SeriennummerPositionItemCollection();

        public MengePositionItem Clone()
        {
            var clone = (MengePositionItem)MemberwiseClone();
            clone.Chargen = new ChargePositionItemCollection();
            clone.Chargen.AddRange(Chargen.Select(c => c.Clone()));
            clone.Seriennummern = new SeriennummerPositionItemCollection();
            clone.Seriennummern.AddRange(Seriennummern.Select(s => s.Clone()));
            return clone;
        }

        /// <summary>Adds the quantity, batches and serial numbers of another position.</summary>
        public MengePositionItem Add(MengePositionItem menge)
        {
            MengeBasis += menge.MengeBasis;
            foreach (var c in menge.Chargen) Chargen.Merge(c.Clone());
            foreach (var s in menge.Seriennummern) Seriennummern.Merge(s.Clone());
            return this;
        }

        /// <summary>
        /// Takes <paramref name="menge"/> off this position into a new one (same place): batches in their order,
        /// one serial number per unit. Asking for the whole quantity or more takes all.
        /// </summary>
        public MengePositionItem Pull(decimal menge)
        {
            if (menge >= MengeBasis)
            {
                var all = Clone();
                ResetMenge();
                Chargen.Clear();
                return all;
            }

            var res = new MengePositionItem { Artikelnummer = Artikelnummer, AuspraegungID = AuspraegungID, LagerPlatzId = LagerPlatzId, MengeBasis = menge };
            MengeBasis -= menge;
            var rest = menge;
            foreach (var c in Chargen.Where(c => c.Menge > 0))
            {
                if (rest <= 0) break;
                var take = Math.Min(c.Menge, rest);
                var pulled = c.Clone();
                pulled.Menge = take;
                res.Chargen.Add(pulled);
                c.Menge -= take;
                rest -= take;
            }
            Chargen.RemoveAll(c => c.Menge == 0);
            foreach (var s in Seriennummern.Take((int)Math.Ceiling(menge)).ToList())
            {
                res.Seriennummern.Add(s);
                Seriennummern.Remove(s);
            }
            return res;
        }

        /// <summary>Parts of <paramref name="menge"/> each (the last one holds the rest).</summary>
        public List<MengePositionItem> Split(decimal menge)
        {
            if (menge <= 0) throw new ArgumentOutOfRangeException(nameof(menge), "Split quantity must be positive.");
            var source = Clone();
            var parts = new List<MengePositionItem>();
            while (source.MengeBasis > 0)
                parts.Add(source.Pull(Math.Min(menge, source.MengeBasis)));
            return parts;
        }

        /// <summary><paramref name="anzahl"/> parts of equal size rounded to <paramref name="nachkommastellen"/> decimals (the last one holds the rest).</summary>
        public List<MengePositionItem> SplitByDivider(int anzahl, int nachkommastellen)
        {
            if (anzahl <= 0) throw new ArgumentOutOfRangeException(nameof(anzahl), "Number of parts must be positive.");
            var size = Math.Round(MengeBasis / anzahl, nachkommastellen);
            var source = Clone();
            var parts = new List<MengePositionItem>();
            for (int i = 0; i < anzahl - 1 && size > 0 && source.MengeBasis > 0; i++)
                parts.Add(source.Pull(Math.Min(size, source.MengeBasis)));
            if (source.MengeBasis > 0 || parts.Count == 0) parts.Add(source);
            return parts;
        }

        /// <summary>The positive part (Item1) and the negative part (Item2) of the quantity and of the batches.</summary>
        public Tuple<MengePositionItem, MengePositionItem> SplitBySign()
        {
            var plus = Clone();
            var minus = Clone();
            plus.Chargen.RemoveAll(c => c.Menge <= 0);
            minus.Chargen.RemoveAll(c => c.Menge >= 0);
            if (Chargen.Any())
            {
                plus.MengeBasis = plus.Chargen.Sum(c => c.Menge);
                minus.MengeBasis = minus.Chargen.Sum(c => c.Menge);
            }
            else
            {
                plus.MengeBasis = Math.Max(MengeBasis, 0);
                minus.MengeBasis = Math.Min(MengeBasis, 0);
            }
            if (MengeBasis >= 0) minus.Seriennummern.Clear();
            else plus.Seriennummern.Clear();
            return Tuple.Create(plus, minus);
        }

        /// <summary>
        /// Takes another position off this one: quantity and batches (a batch missing here becomes negative),
        /// serial numbers removed. A result below zero throws only when <paramref name="negativErlaubt"/> is false
        /// (026 passes it and catches the throw); the one-argument form lets it go below zero (084 reads the shortfall).
        /// </summary>
        public MengePositionItem Substract(MengePositionItem menge, bool negativErlaubt = true)
        {
            if (!negativErlaubt && menge.MengeBasis > MengeBasis)
                throw new InvalidOperationException($"Menge {MengeBasis} kleiner als {menge.MengeBasis}");
            MengeBasis -= menge.MengeBasis;
            foreach (var c in menge.Chargen)
            {
                var negative = c.Clone();
                negative.Menge = -c.Menge;
                Chargen.Merge(negative);
            }
            foreach (var s in menge.Seriennummern) Seriennummern.RemoveAll(x => x.Equals(s));
            return this;
        }

        /// <summary>The same position with the opposite sign.</summary>
        public MengePositionItem Revert()
        {
            var res = Clone();
            res.MengeBasis = -MengeBasis;
            res.Chargen.ForEach(c => c.Menge = -c.Menge);
            return res;
        }

        /// <summary>Sets the quantity and the batch quantities to zero and drops the serial numbers.</summary>
        public void ResetMenge()
        {
            MengeBasis = 0;
            Chargen.ForEach(c => c.Menge = 0);
            Seriennummern.Clear();
        }

        /// <summary>True when both hold the same quantity, batch quantities and serial numbers.</summary>
        public bool EqualsMenge(MengePositionItem menge) =>
            menge != null && MengeBasis == menge.MengeBasis
            && Chargen.Where(c => c.Menge != 0).All(c => menge.Chargen.Find(c.Charge)?.Menge == c.Menge)
            && menge.Chargen.Where(c => c.Menge != 0).All(c => Chargen.Find(c.Charge)?.Menge == c.Menge)
            && Seriennummern.Count == menge.Seriennummern.Count && Seriennummern.All(menge.Seriennummern.Contains);
    }

    public class ChargePositionItem
    {
        public string Charge { get; set; }
        public decimal Menge { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public string Langtext { get; set; }

        public ChargePositionItem Clone() => (ChargePositionItem)MemberwiseClone();
    }

    public class SeriennummerPositionItem
    {
        public string Seriennummer { get; set; }

        public SeriennummerPositionItem Clone() => (SeriennummerPositionItem)MemberwiseClone();

        public override bool Equals(object obj) => obj is SeriennummerPositionItem s && string.Equals(s.Seriennummer, Seriennummer, StringComparison.OrdinalIgnoreCase);

        public override int GetHashCode() => (Seriennummer ?? "").ToLowerInvariant().GetHashCode();
    }

    /// <summary>The batches of a quantity, keyed by the batch number in lower case (037 looks them up and removes them by it).</summary>
    public class ChargePositionItemCollection : System.Collections.ObjectModel.KeyedCollection<string, ChargePositionItem>
    {
        protected override string GetKeyForItem(ChargePositionItem item) => item.Charge?.ToLower();

        public void AddRange(IEnumerable<ChargePositionItem> items) { foreach (var item in items) Add(item); }

        public void ForEach(Action<ChargePositionItem> action) { foreach (var item in this.ToList()) action(item); }

        public int RemoveAll(Predicate<ChargePositionItem> match)
        {
            var removed = this.Where(c => match(c)).ToList();
            foreach (var item in removed) Remove(item);
            return removed.Count;
        }

        public ChargePositionItem Find(string charge) => this.FirstOrDefault(c => string.Equals(c.Charge, charge, StringComparison.OrdinalIgnoreCase));

        /// <summary>Adds the quantity to the batch of the same number, or the batch itself when it is new.</summary>
        public ChargePositionItemCollection Merge(ChargePositionItem charge)
        {
            var existing = Find(charge.Charge);
            if (existing == null) Add(charge);
            else existing.Menge += charge.Menge;
            return this;
        }

        // the form of 097: all batches of another collection
        public ChargePositionItemCollection Merge(IEnumerable<ChargePositionItem> chargen)
        {
            foreach (var c in chargen.ToList()) Merge(c);
            return this;
        }
    }

    public class SeriennummerPositionItemCollection : List<SeriennummerPositionItem>
    {
        /// <summary>Adds the serial number unless it is there already.</summary>
        public SeriennummerPositionItemCollection Merge(SeriennummerPositionItem seriennummer)
        {
            if (!Contains(seriennummer)) Add(seriennummer);
            return this;
        }

        // the form of 097: all serial numbers of another collection
        public SeriennummerPositionItemCollection Merge(IEnumerable<SeriennummerPositionItem> seriennummern)
        {
            foreach (var s in seriennummern.ToList()) Merge(s);
            return this;
        }
    }

    /// <summary>Quantities of one article at several storage places, one item a place.</summary>
    public class MengePositionItemCollection : List<MengePositionItem>
    {
        public MengePositionItem Lookup(int lagerPlatzId) => this.FirstOrDefault(m => m.LagerPlatzId == lagerPlatzId);

        /// <summary>Adds the position to the item of its storage place (a copy of it when the place is new).</summary>
        public MengePositionItemCollection Merge(MengePositionItem menge)
        {
            var existing = Lookup(menge.LagerPlatzId);
            if (existing == null) Add(menge.Clone());
            else existing.Add(menge);
            return this;
        }

        public MengePositionItemCollection Merge(IEnumerable<MengePositionItem> mengen)
        {
            foreach (var m in mengen.ToList()) Merge(m);
            return this;
        }

        /// <summary>Takes the quantity of <paramref name="menge"/> off the places in their order.</summary>
        public MengePositionItemCollection Pull(MengePositionItem menge)
        {
            var res = new MengePositionItemCollection();
            var rest = menge.MengeBasis;
            foreach (var m in this.Where(m => m.MengeBasis > 0))
            {
                if (rest <= 0) break;
                var pulled = m.Pull(Math.Min(rest, m.MengeBasis));
                rest -= pulled.MengeBasis;
                res.Merge(pulled);
            }
            RemoveAll(m => m.MengeBasis == 0 && !m.Chargen.Any() && !m.Seriennummern.Any());
            return res;
        }

        /// <summary>Takes the quantity of one batch off the places that hold it, in their order.</summary>
        public MengePositionItemCollection Pull(ChargePositionItem charge)
        {
            var res = new MengePositionItemCollection();
            var rest = charge.Menge;
            foreach (var m in this)
            {
                var c = m.Chargen.Find(charge.Charge);
                if (rest <= 0) break;
                if (c == null || c.Menge <= 0) continue;
                var take = Math.Min(c.Menge, rest);
                c.Menge -= take;
                m.MengeBasis -= take;
                rest -= take;
                var pulled = c.Clone();
                pulled.Menge = take;
                var part = new MengePositionItem { Artikelnummer = m.Artikelnummer, AuspraegungID = m.AuspraegungID, LagerPlatzId = m.LagerPlatzId, MengeBasis = take };
                part.Chargen.Add(pulled);
                res.Merge(part);
            }
            return res;
        }

        /// <summary>Takes the quantities of the other places off the items of the same place.</summary>
        public MengePositionItemCollection Substruct(IEnumerable<MengePositionItem> mengen)
        {
            foreach (var m in mengen)
            {
                var existing = Lookup(m.LagerPlatzId);
                if (existing == null) Add(m.Revert());
                else existing.Substract(m, true);
            }
            return this;
        }
    }
}
