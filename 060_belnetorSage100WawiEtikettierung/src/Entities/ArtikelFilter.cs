/*
 * Plain field container for selecting articles: four bool switches, plus from/to bounds for
 * article number, AuspraegungID and article group, and an ArtikelgruppeTempKeys string.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
	public class ArtikelFilter
	{
		public bool Grundartikel;
		public bool StandardEan;
		public bool PrintChargeSerienNr;
		public bool SaveStammdaten;

		public string ArtikelnummerVon;
		public string ArtikelnummerBis;
		public int AuspraegungIdVon;
		public int AuspraegungIdBis;
		public string ArtikelgruppeTempKeys;
		public string ArtikelgruppeVon;
		public string ArtikelgruppeBis;
	}
}
