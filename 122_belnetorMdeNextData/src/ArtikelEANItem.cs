/*
 * Maps a row of abaArtikelEAN whose key spans all four properties, Artikel, Mandant, AuspraegungID
 * and EANNummer, so one article can list several EAN numbers per AuspraegungID.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    [belnetor.Extensions.Data.SqlTableInstruction("abaArtikelEAN")]
    public class ArtikelEANItem
    {
        [belnetor.Extensions.Data.Key]
        public string Artikel { get; set; }

        [belnetor.Extensions.Data.Key]
        public Int16 Mandant { get; set; }

        [belnetor.Extensions.Data.Key]
        public int AuspraegungID { get; set; }

        [belnetor.Extensions.Data.Key]
        public string EANNummer { get; set; }

        public ArtikelEANItem Clone()
        {
            return (ArtikelEANItem)this.MemberwiseClone();
        }
    }
}
