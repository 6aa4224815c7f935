/*
 * Holds one content entry of a group with its amount in grams and optional validity bounds.
 * InhaltsstoffItem and Parent are left out of SQL mapping and are filled by the loaders, and
 * InhaltsstoffItem may be null.
 */
using System;

using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public class VerpackVerordnungGruppeInhaltsstoffItem
    {
        public int ID { get; set; }
        public short Mandant { get; set; }
        public string Gruppe { get; set; }
        public string Inhaltsstoff { get; set; }
        public DateTime? GueltigVon { get; set; }
        public DateTime? GueltigBis { get; set; }
        public decimal MengeInGramm { get; set; }

        [SqlIgnoreProperty]
        public InhaltsstoffItem InhaltsstoffItem { get; set; }

        [SqlIgnoreProperty]
        public VerpackVerordnungGruppeItem Parent { get; set; }
    }
}
