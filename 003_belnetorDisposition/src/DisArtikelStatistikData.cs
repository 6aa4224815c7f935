/*
 * Reads one abaDisArtikelStatistik row by its four-column key and, depending on one configuration
 * bit, blanks the Rav and Rahmenvertrag columns of that table for a whole Mandant.
 */
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Dapper;
using System.Data;
using System.Linq;

namespace belnetor.Disposition
{
    public static class DisArtikelStatistikData
    {
        /// <summary>
        /// All columns are selected and mapped by
        /// DapperIntegration.QueryWithUserFieldsFirstOrDefault; the four filter values correspond
        /// to the key properties of DisArtikelStatistik.
        /// </summary>
        public static DisArtikelStatistik Get(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string standort)
        {
            const string sqlTemplate = "select * from abaDisArtikelStatistik where Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Standort = @standort";

            var args = new
            {
                Mandant = manId,
                artikelnummer = artikelnummer,
                auspraegungId = auspraegungId,
                standort = standort
            };

            var item =  DapperIntegration.QueryWithUserFieldsFirstOrDefault<DisArtikelStatistik>(conn, sqlTemplate, args, trans);
            return item;
        }

        public static void SyncProConfig(IDbConnection conn, IDbTransaction trans, short manId, int prodTrackConfig)
        {
	        // If the SynchronisiereMitRV bit is set in prodTrackConfig, nothing changes. Only when
	        // that bit is clear are the listed columns set to NULL on every row of the Mandant,
	        // whatever the other bits hold.
	        if ((prodTrackConfig & (int) abaConfigValuesProduktivitaetsTracking.SynchronisiereMitRV) != 0)
		        return;

	        const string sqlTemplate = "update abaDisArtikelStatistik set RavMengeOffen = null, RavMengeOffenVorWiederVerfuegbar = null, RavMengeOffenGesamt = null, ReichweiteRavMengeOffenDatum = null, ReichweiteRavMengeOffen = null, RahmenvertragBeginn = null, RahmenvertragEnde = null, RahmenvertragErsterPlantermin = null where Mandant = @mandant";

	        var args = new
	        {
		        mandant = manId
	        };

	        conn.Execute(sqlTemplate, args, trans);

        }
    }
}
