/*
 * Holds the description texts of one article in one Sprache for one Mandant, with
 * "ArtikelBezeichnung" as its user-defined-field class name; ArtikelItem gathers these in
 * Bezeichnungen.
 */
namespace belnetor.Shared.Data
{
    public class ArtikelBezeichnungItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName
        {
            get { return "ArtikelBezeichnung"; }
        }
        public string Artikelnummer { get; set; }
        public string Sprache { get; set; }
        public short Mandant { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Dimensionstext { get; set; }
        public string Langtext { get; set; }
    }
}
