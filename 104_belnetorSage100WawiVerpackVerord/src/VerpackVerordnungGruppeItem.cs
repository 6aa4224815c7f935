/*
 * Holds one group's header row; Aktiv decides whether the default Get calls return it. The Artikel
 * and Inhaltsstoffe lists start empty and are left out of SQL mapping. They cannot be replaced
 * from outside and are filled by VerpackVerordnungGruppeData.LoadDetails.
 */
using System.Collections.Generic;

using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public class VerpackVerordnungGruppeItem
    {
        public short Mandant { get; set; }
        public string Gruppe { get; set; }
        public string Bezeichnung { get; set; }
        public string Kommentar { get; set; }
        public bool Aktiv { get; set; }

        [SqlIgnoreProperty]
        public List<VerpackVerordnungGruppeArtikelItem> Artikel { get; private set; } = new List<VerpackVerordnungGruppeArtikelItem>();

        [SqlIgnoreProperty]
        public List<VerpackVerordnungGruppeInhaltsstoffItem> Inhaltsstoffe { get; private set; } = new List<VerpackVerordnungGruppeInhaltsstoffItem>();
    }
}
