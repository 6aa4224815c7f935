/*
 * Supplies user-field names for automatically created production orders and a query for older
 * unfinished ones.
 */
using Renlarex.OfficeLine.Engine;
using System;
using belnetor.Sage100.Integration.Data;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Mde.RENROZO
{
    public static class OnlinePpsData
    {
        public const string UserFieldFaMdeAutoAnlageDatum = "USER_MDEAutoAnalgeDatum";
        public const string UserFieldFaMdeAutoAnlageCharge = "USER_MDEAutoAnlageCharge";
        public const string UserFieldFaMdeAutoAnlageVerfallsdatum = "USER_MDEAutoAnlageVerfallsdatum";

        public static IEnumerable<int> GetObsoleteFas(Mandant man, string artikel, int auspraegungId, DateTime anlagedatum)
        {
            // Returns the BelIds of unfinished production documents for the same mandant, article
            // and variant whose auto-creation date lies before the given date, oldest first and by
            // BelId on equal dates.
            var sql = "select BelId from ELBELORPpsFaBelege with (readuncommitted)  where Mandant = @manId and Artikelnummer = @artikel and AuspraegungId = @auspraegungId and USER_MDEAutoAnalgeDatum < @anlageDatum and istBeendet = 0 order by USER_MDEAutoAnalgeDatum, BelId";
            return man.MainDevice.Query<int>(sql, new { manId = man.Id, artikel = artikel, auspraegungId = auspraegungId, anlageDatum = anlagedatum });
        }
    }
}
