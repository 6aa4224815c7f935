/*
 * Plain data object linking an article variant to a load carrier, with a count factor and a
 * calculation kind. Both string properties start empty, not null.
 */
namespace belnetor.Mde.Next.Data
{
    public class ArtikelLadungstraegerItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; } = "";
        public int AuspraegungID { get; set; }
        public string Ladungstraeger { get; set; } = "";
        public short Typ { get; set; }
        public int AnzahlFaktor { get; set; }
        public short Berechnungsart { get; set; }
        public bool IstHauptLadungstraeger { get; set; }
    }
}
