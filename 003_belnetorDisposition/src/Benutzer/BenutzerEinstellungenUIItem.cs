/*
 * A settings row that Dapper fills from abaDisBenutzerEinstellungenUI by matching column names to
 * these properties.
 */
using System;

namespace belnetor.Disposition.Benutzer
{
    public class BenutzerEinstellungenUIItem
    {
        public Int16 Mandant { get; set; }
        public string Benutzer { get; set; }
        public string MasterElement { get; set; }
        public string DetailElement { get; set; }
        public bool Sichtbar { get; set; }
        public BenutzerEinstellungenUIItem()
        { }
    }
}
