/*
 * Holds article selection criteria: ranges of article numbers and groups, an active-only flag and
 * a selection string.
 */
namespace belnetor.AbsatzplanKI.Entities
{
    public class FilterItem
    {
        public string ArtikelnummerVon;
        public string ArtikelnummerBis;
        public string ArtikelgruppeVon;
        public string ArtikelgruppeBis;
        public bool NurAktiveArtikel;
        public string Artikelauswahl;
    }
}
