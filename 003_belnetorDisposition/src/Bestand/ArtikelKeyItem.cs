/*
 * Identifies an article row by Artikelnummer, AuspraegungId and Standort for LagerbestandZukunft
 * lookups.
 */
namespace belnetor.Disposition.Bestand
{
    class ArtikelKeyItem
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Standort { get; set; }
    }
}
