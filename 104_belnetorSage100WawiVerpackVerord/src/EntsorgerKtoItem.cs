/*
 * Holds one Kontokorrent row of an Entsorger, tied to an Artikelnummer and AuspraegungID with a
 * validity range, plus a Parent link to the owning EntsorgerItem.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert einen Entsorger-Kontokorrent Datensatz.
    /// </summary>
    public class EntsorgerKtoItem
    {
        public int ID { get; set; }

        public Int16? Mandant { get; set; }

        public string Entsorger { get; set; }

        public string Kto { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public DateTime? GueltigVon { get; set; }

        public DateTime? GueltigBis { get; set; }

        [SqlIgnoreProperty]
        public EntsorgerItem Parent { get; set; }

        /// <summary>
        /// MemberwiseClone copies every field, then Parent is moved to the given new owner, as
        /// EntsorgerItem.Clone needs.
        /// </summary>
        public EntsorgerKtoItem Clone(EntsorgerItem parent)
        {
            var item = (EntsorgerKtoItem)this.MemberwiseClone();
            item.Parent = parent;
            return item;
        }
    }
}
