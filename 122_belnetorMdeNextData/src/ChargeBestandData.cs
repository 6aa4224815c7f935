/*
 * Reads batch stock for one article and variant as ChargeBestandItem rows by building SQL text
 * step by step and running it through Dapper. Get unpacks a parameter dictionary and passes the
 * values to GetBestandChargen, which sums stock per batch from the stock view. GetChargeBestand
 * starts instead from a given list of batches, so batches without stock still appear. Both methods
 * branch on DatabaseState.HasRvb, which is false until DatabaseState.Init has run, to choose extra
 * columns, the variant join and the source of the release status.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using Dapper;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public static class ChargeBestandData
    {
        public static IEnumerable<ChargeBestandItem> Get(IDbConnection conn, IDbTransaction trans, Dictionary<string, object> prms)
        {
            // Artikel, AuspraegungId, PlatzId and Mandant must all be present, or the dictionary
            // indexer throws KeyNotFoundException.
            string artikel = (string)prms["Artikel"];
            int auspraegungId = Convert.ToInt32(prms["AuspraegungId"]);
            var platzId = Convert.ToInt32(prms["PlatzId"]);
            var mandant = Convert.ToInt16(prms["Mandant"]);
            // FreigabeStatus is optional; when the key is absent the status stays null and batches
            // of every status are read.
            var freigabeStatus = prms.ContainsKey("FreigabeStatus")
                ? (ZulassigeFreigabeStatus?) (ZulassigeFreigabeStatus)Convert.ToInt32(prms["FreigabeStatus"])
                : null;

            var items = GetBestandChargen(conn, trans, mandant, artikel, auspraegungId, platzId, freigabeStatus).ToList();
            return items;
        }
        private static IEnumerable<ChargeBestandItem> GetBestandChargen(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, int platzId
            , ZulassigeFreigabeStatus? status)
        {
            var stmt = @"select b.Mandant, b.Artikelnummer Artikel, b.AuspraegungID, b.Charge, b.Verfallsdatum";
            // With platzId 0 the place column is not selected, filtered or grouped, so stock is
            // summed over all places: 5 units on place 10 and 3 on place 11 give one row with
            // Bestand 8.
            if (platzId != 0)
                stmt += ", b.lagerplatzid PlatzID";
            stmt += ", SUM(b.MengeBasis) Bestand ";
            // Without RVB the status is the constant 3, so the status filter below becomes 3 =
            // @status and keeps every row when the requested value is 3 and none otherwise.
            stmt += DatabaseState.HasRvb
                ? ", c.USER_ErstelltDatum ErstelltDatum, c.USER_ChargeExtern ChargeExtern, b.FreigabeStatus "
                : ", 3 as FreigabeStatus ";
            // The inner join drops stock rows with no matching ELBELORChargen entry, and batches
            // without stock rows never appear.
            stmt += @" from abavwMdeArtikelBestand b
                    inner join ELBELORChargen c with(readuncommitted)
                       on c.Mandant = b.Mandant and c.Artikel = b.Artikelnummer and c.Charge = b.Charge";
            if (DatabaseState.HasRvb)
                stmt += " and c.AuspraegungID = b.AuspraegungID";
            stmt += @" where b.Mandant = @mandant and b.Artikelnummer = @artikel and b.AuspraegungID = @auspraegungId";
            if (platzId != 0)
                stmt += " and b.lagerplatzid = @platzId";
            if (status.HasValue)
                stmt += DatabaseState.HasRvb ? " and b.FreigabeStatus = @status" : " and 3 = @status";
            // Each optional column added to the select list is added here too, because every
            // non-aggregated column must be grouped for SUM to be valid.
            stmt += " group by b.Mandant, b.Artikelnummer, b.AuspraegungID, b.Charge, b.Verfallsdatum";
            if (platzId != 0)
                stmt += ", b.lagerplatzid";
            if (DatabaseState.HasRvb)
                stmt += ", c.USER_ErstelltDatum, c.USER_ChargeExtern, b.FreigabeStatus";

            return conn.Query<ChargeBestandItem>(stmt,
                new { mandant, artikel = artikel, auspraegungId = auspraegungId, platzId = platzId, status }, trans);
        }
        /// <summary>
        /// Starts from ELBELORChargen and left-joins stock, so a requested batch with no stock still
        /// returns a row, with a null sum.
        /// </summary>
        public static IEnumerable<ChargeBestandItem> GetChargeBestand(IDbConnection conn, IDbTransaction trans,
            short mandant, int platzId, string artikel, int auspraegungId, params string[] chargen)
        {
            var tsql = @"select c.Mandant, c.Artikel, b.AuspraegungID, c.Charge, c.Verfallsdatum";
            // isnull puts the requested place on rows for batches without stock, so they are
            // grouped under that place.
            if (platzId != 0)
                tsql += ", isnull(b.lagerplatzid, @platzId) PlatzID";
            tsql += ", SUM(b.MengeBasis) Bestand ";
            tsql += DatabaseState.HasRvb
                ? ", c.USER_ErstelltDatum ErstelltDatum, c.USER_ChargeExtern ChargeExtern, c.abaFreigabeStatus FreigabeStatus "
                : ", 3 as FreigabeStatus ";
            // Conditions on b stay in the ON clause; in WHERE they would remove the stockless rows
            // that the left join keeps.
            tsql += @" from ELBELORChargen c
                   left join abavwMdeArtikelBestand b with(readuncommitted)
                    on c.Mandant = b.Mandant and c.Artikel = b.Artikelnummer and c.Charge = b.Charge ";
            if (platzId != 0)
                tsql += " and isnull(b.lagerplatzid, @platzId) = @platzId";
            if (DatabaseState.HasRvb)
                tsql += " and c.AuspraegungID = b.AuspraegungID";
            tsql += " and b.AuspraegungID = @auspraegungID";
            // Dapper expands the chargen array into an IN list with one parameter per batch.
            tsql += @" where c.Mandant = @mandant and c.Artikel = @artikel and c.Charge in @chargen";
            if (DatabaseState.HasRvb)
                tsql += " and isnull(b.AuspraegungID, @auspraegungID)  = @auspraegungID and c.AuspraegungID = @auspraegungID";
            tsql += " group by c.Mandant, c.Artikel, b.AuspraegungID, c.Charge, c.Verfallsdatum";
            if (platzId != 0)
                tsql += ", isnull(b.lagerplatzid, @platzId)";
            if (DatabaseState.HasRvb)
                tsql += ", c.USER_ErstelltDatum, c.USER_ChargeExtern, c.abaFreigabeStatus";
            // On SQLite the statement built above is replaced by one that lists only the batches,
            // with Bestand and PlatzID fixed at 0 and platzId ignored.
            if(conn.DBEngine() == DatabaseEngine.SQLite) {
                tsql = @"select c.Mandant, c.Artikel, c.Charge, c.Verfallsdatum, 0 PlatzID, 0 Bestand ";
                tsql += DatabaseState.HasRvb ? ", c.AuspraegungID, c.USER_ErstelltDatum ErstelltDatum, c.USER_ChargeExtern ChargeExtern, c.abaFreigabeStatus FreigabeStatus " : ", 3 as FreigabeStatus ";
                tsql += " from ELBELORChargen c"
                        + "  where c.Mandant = @mandant and c.Artikel = @artikel and c.Charge in @chargen";
                if (DatabaseState.HasRvb) tsql += " and c.AuspraegungID = @auspraegungId";

            }
            return conn.Query<ChargeBestandItem>(tsql,
                new { mandant, artikel, auspraegungId, platzId, chargen }, trans);
        }

    }
}
