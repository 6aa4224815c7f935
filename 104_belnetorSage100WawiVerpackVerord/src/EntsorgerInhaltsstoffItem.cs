/*
 * Holds one Inhaltsstoff row of an Entsorger with its validity range and price, plus a Parent link
 * to the owning EntsorgerItem that EntsorgerData.LoadDetails or EntsorgerItem.Clone sets.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert einen Entsorger-Inhaltsstoffdatensatz.
    /// </summary>
    public class EntsorgerInhaltsstoffItem
    {
        public int ID { get; set; }

        public Int16? Mandant { get; set; }

        public string Entsorger { get; set; }

        public string Inhaltsstoff { get; set; }

        public DateTime? GueltigVon { get; set; }

        public DateTime? GueltigBis { get; set; }

        public decimal? Preis { get; set; }

        [SqlIgnoreProperty]
        public EntsorgerItem Parent { get; set; }

        /// <summary>
        /// MemberwiseClone copies every field, then Parent is moved to the given new owner.
        /// </summary>
        public EntsorgerInhaltsstoffItem Clone(EntsorgerItem parent)
        {
            var item = (EntsorgerInhaltsstoffItem)this.MemberwiseClone();
            item.Parent = parent;
            return item;
        }
    }
}
