/*
 * Header row of ELBELORDispostapel. The constructor sets Positionen to an empty list, so
 * DispostapelData can add to it and iterate it without null checks.
 */
using System.Collections.Generic;
using belnetor.Shared.Data;

namespace belnetor.Disposition.Dispostapel
{
    public class DispostapelItem
    {
        public DispostapelItem()
        {
            Positionen = new List<DispostapelPositionItem>();
        }

        public short Mandant { get; set; }
        public string Stapelkennung { get; set; }
        public short Stapeltyp { get; set; }
        public string USER_Standort { get; set; }

        [SqlIgnoreProperty]
        public List<DispostapelPositionItem> Positionen { get; set; }
    }
}
