/*
 * Holds one article assignment of a group with optional validity bounds and an inheritance flag.
 * Parent is left out of SQL mapping and is set by VerpackVerordnungGruppeData.LoadDetails to the
 * owning group.
 */
using System;

using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public class VerpackVerordnungGruppeArtikelItem
    {
        public int ID { get; set; }
        public short Mandant { get; set; }
        public string Gruppe { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public DateTime? GueltigVon { get; set; }
        public DateTime? GueltigBis { get; set; }
        public bool Vererbung { get; set; }

        [SqlIgnoreProperty]
        public VerpackVerordnungGruppeItem Parent { get; set; }
    }
}
