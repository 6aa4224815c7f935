/*
 * Holds one Entsorger row with its Kontokorrent and Inhaltsstoff children; both lists are created
 * empty with the object and filled by EntsorgerData.LoadDetails.
 */
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert einen Entsorger.
    /// </summary>
    public class EntsorgerItem
    {
        public Int16 Mandant { get; set; }

        public string Entsorger { get; set; }

        public string Bezeichnung { get; set; }

        public string Kommentar { get; set; }

        public bool? Aktiv { get; set; }

        [SqlIgnoreProperty]
        public List<EntsorgerKtoItem> Kontokorrente { get; private set; } = new List<EntsorgerKtoItem>();

        [SqlIgnoreProperty]
        public List<EntsorgerInhaltsstoffItem> Inhaltsstoffe { get; private set; } = new List<EntsorgerInhaltsstoffItem>();

        /// <summary>
        /// Deep copy: MemberwiseClone alone would leave the copy sharing both lists with the
        /// original, so new lists are built from cloned children whose Parent is the copy.
        /// </summary>
        public EntsorgerItem Clone()
        {
            var item =  (EntsorgerItem)this.MemberwiseClone();

            item.Kontokorrente = new List<EntsorgerKtoItem>();
            foreach (var kto in Kontokorrente)
                item.Kontokorrente.Add(kto.Clone(item));

            item.Inhaltsstoffe = new List<EntsorgerInhaltsstoffItem>();
            foreach (var artikel in Inhaltsstoffe)
                item.Inhaltsstoffe.Add(artikel.Clone(item));

            return item;
        }
    }
}
