/*
 * Plain data object holding one titled picture, as raw bytes, for an article variant.
 */
namespace belnetor.Mde.Next.Data
{
    public class ArtikelPicturetem
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Titel { get; set; }
        public byte[] Bild { get; set; }
    }
}
