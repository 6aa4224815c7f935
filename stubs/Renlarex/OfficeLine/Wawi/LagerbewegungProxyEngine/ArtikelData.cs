// Stand-in for the Renlarex host: the article the stock assistant books (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class ArtikelData
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        /// <summary>The article is booked on assigned storage places (ELBELORArtikel.Lagerplatzzuordnung).</summary>
        public bool Lagerplatzzuordnung { get; set; }
    }
}
