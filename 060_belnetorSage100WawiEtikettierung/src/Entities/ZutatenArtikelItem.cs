/*
 * Holds the ingredient text of an article variant in plain and RTF form, with a flag for rich text
 * set alongside. The class does not keep the two texts in sync.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class ZutatenArtikelItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => null;

        public short Mandant { get; set; }
        public int Id { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Zutaten { get; set; }
        public string ZutatenRTF { get; set; }
        public bool ZutatenIstRichtext { get; set; }
    }
}
