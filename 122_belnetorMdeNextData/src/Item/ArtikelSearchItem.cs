/*
 * Data holder for one article search hit: the article number, the two Beziechnung fields,
 * matchcode, EAN and a variant id with its three display texts. It has no table attribute and no
 * Key marks.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data.Item
{
    public class ArtikelSearchItem
    {
        public string Artikelnummer { get; set; }

        public string Beziechnung1 { get; set; }

        public string Beziechnung2 { get; set; }

        public string Matchcode { get; set; }

        /// <summary>
        /// This is a non-nullable int, so a hit built without a variant reads 0 here.
        /// </summary>
        public int AuspraegungId { get; set; }

        public string Auspraegung1Text { get; set; }

        public string Auspraegung2Text { get; set; }

        public string AuspraegungText { get; set; }

        public string EANNummer { get; set; }
    }
}
