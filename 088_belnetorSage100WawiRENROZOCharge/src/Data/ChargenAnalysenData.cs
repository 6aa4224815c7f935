/*
 * Computes the running number of a Wiederholung within one Charge of an article and variant from
 * the dalnoViaAnalysen table.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
    public static class ChargenAnalysenData
    {
        public static int GetWiederholungsNummer(Mandant man, string artikelnummer, int auspraegungId, string charge, int wiederholungsId)
        {
            // Counts distinct positive WiederholungsIDs up to and including the given one, which
            // gives its 1-based position; null IDs become 0 and drop out. Example: stored IDs 3,
            // 8, 8, 12 with wiederholungsId 8 group to 3 and 8, so the result is 2.
            string sql = @"
SELECT COUNT(*) AS Wdh_Nr 
FROM (
   SELECT ca2.WiederholungsID 
   FROM  dalnoViaAnalysen ca2 WITH (ReadUncommitted)
   WHERE ca2.Mandant = @Mandant AND ca2.Artikelnummer = @Artikelnummer 
   	AND ca2.AuspraegungID = @AuspraegungID AND ca2.Charge = @Charge 
   	AND ISNULL(ca2.WiederholungsID, 0) > 0 AND ISNULL(ca2.WiederholungsID, 0) > 0 
   	AND @WiederholungsID >= ca2.WiederholungsID 
   GROUP BY ca2.WiederholungsID 
) AS tmp
";

            var sqlParams = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                Charge = charge,
                WiederholungsID = wiederholungsId
            };

            // COUNT(*) over the grouped subquery returns one row even with no match, so the result
            // is then 0.
            var wdhNr = man.MainDevice.ExecuteScalar<int>(sql, sqlParams);

            return wdhNr;
        }
    }
}
