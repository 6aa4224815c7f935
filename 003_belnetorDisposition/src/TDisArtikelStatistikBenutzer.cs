/*
 * Holds one row of per-user, per-site statistics: totals for price, weight, volume and three value
 * columns, an identity ID and a nullable changed flag.
 */
namespace belnetor.Disposition
{
    public class TDisArtikelStatistikBenutzer
    {
        public int ID { get; set; }
        public short? Mandant { get; set; }
        public string Standort { get; set; }
        public string Benutzer { get; set; }
        public decimal? Gesamtpreis { get; set; }
        public decimal? GesamtGewicht { get; set; }
        public decimal? GesamtVolumen { get; set; }
        public decimal? GesamtWertMEK { get; set; }
        public decimal? GesamtWertKEK { get; set; }
        public decimal? GesamtWertLEK { get; set; }
        public bool? IstGeaendert { get; set; }
    }
}
