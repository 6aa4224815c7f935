/*
 * Row of abaArtikelEAN whose four properties all carry KeyAttribute, linking Mandant, Artikel,
 * AuspraegungID and EANNummer; Clone returns a shallow MemberwiseClone copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstructionAttribute("abaArtikelEAN")]
    public class ArtikelEANItem
    {
        [belnetor.Data.KeyAttribute]
        public short Mandant { get; set; }

        [belnetor.Data.KeyAttribute]
        public string Artikel { get; set; } = "";

        [belnetor.Data.KeyAttribute]
        public int AuspraegungID { get; set; }

        [belnetor.Data.KeyAttribute]
        public string EANNummer { get; set; } = "";

        public ArtikelEANItem Clone()
        {
            return (ArtikelEANItem)(this.MemberwiseClone());
        }
    }
}
