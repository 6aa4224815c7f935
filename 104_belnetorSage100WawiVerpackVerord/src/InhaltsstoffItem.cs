/*
 * Holds one ingredient master record of a client, with its group reference and active flag. The
 * Artikel and Laender lists start empty and have private setters, so callers fill them in place
 * and cannot replace them from outside.
 */
using belnetor.Sage100.Wawi.VerpackVerordnung.Helper;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public class InhaltsstoffItem
    {
        public short Mandant { get; set; }

        public string Inhaltsstoff { get; set; }

        public string Bezeichnung { get; set; }

        public string Gruppe { get; set; }

        public string Kommentar { get; set; }

        public bool Aktiv { get; set; }

        [SqlIgnoreProperty]
        public List<InhaltsstoffArtikelItem> Artikel { get; private set; } = new();

        [SqlIgnoreProperty]
        public List<InhaltsstoffLandItem> Laender { get; private set; } = new();
    }
}
