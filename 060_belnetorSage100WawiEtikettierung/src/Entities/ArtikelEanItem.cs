/*
 * Pairs one EANNummer string with the Mandant, Artikel and AuspraegungID it is stored for;
 * UserDefinedFieldsClassName is overridden to return null.
 */
using belnetor.Shared.Data;
namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class ArtikelEanItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => null;

        public ArtikelEanItem() { }

        public short Mandant { get; set; }
        public string Artikel { get; set; }
        public int AuspraegungID { get; set; }
        public string EANNummer { get; set; }
    }
}
