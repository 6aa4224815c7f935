/*
 * Holds one line of an article's Stueckliste list, pairing Stueckliste with Element for a Mandant
 * and AuspraegungID; Menge and Sortierung may be null.
 */
using belnetor.Shared.FromSage;
using Dapper;

namespace belnetor.Shared.Data
{
    public class ArtikelStuecklisteItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName
        {
            get { return "ArtikelStueckliste"; }
        }

        public string Stueckliste { get; set; }
        public string Element { get; set; }
        public short Mandant { get; set; }
        public int AuspraegungID { get; set; }
        public decimal? Menge { get; set; }
        public int? Sortierung { get; set; }
    }
}
