/*
 * Lists the open order lines for one article and variant, optionally limited to one document,
 * using a single SQL query run through Dapper. Only lines of document types marked as ordering
 * with an effect, in unfulfilled processes, with ordered quantity above delivered minus returned,
 * are returned. Each line takes the priority of its most specific availability rule. Rows come
 * back sorted by effective delivery date and then by priority.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using Renlarex.OfficeLine.Data;
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    /// <summary>
    /// Row type for the query result. Dapper fills these extra properties from the matching column
    /// names in the final select.
    /// </summary>
    public class AbfBelegPosition : Integration.Telrirel.TelrirelBelegPosition
    {
        public DateTime Liefertermin { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }
    }

    public static class BelegData
    {
        public static IEnumerable<AbfBelegPosition> GetBelegeBeauftragendOffen(Mandant mandant, string artikelnummer, int auspraegungId, int belId)
        {
            // ROW_NUMBER per order line ranks the matching availability rule rows: account first, then
            // customer group, then document type, then lowest priority. Only rank 1 is kept, so
            // the most specific rule decides the priority, and an order with no rule gets 999.
            string sql =
                @";with cte(LfdNr, Prioritaet, BelID, BelPosID, Liefertermin, Artikelnummer, AuspraegungID) as (select ROW_NUMBER() OVER(PARTITION BY b.BelID, bp.BelPosID
                                ORDER BY verfk.Kto desc, verfk.Kundengruppe desc, verfk.Kennzeichen desc, verfk.Prioritaet asc) AS LfdNr
   , isnull(verfk.Prioritaet, 999) as Prioritaet, b.BelID, bp.BelPosID, bp.Liefertermin, bp.Artikelnummer, bp.AuspraegungID
       from KHKVKBelege b with (readuncommitted)
    inner join KHKVKBelegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen
   inner join KHKVKBelegePositionen bp with (readuncommitted) on bp.Mandant = b.Mandant and bp.BelID = b.BelID
   inner join KHKVKVorgaenge v with (readuncommitted) on v.Mandant = b.Mandant and v.VorID = b.VorID
   inner join KHKVKVorgaengePositionen vp with (readuncommitted) on vp.Mandant = v.Mandant
        and vp.VorID = v.VorID and vp.VorPosID = bp.VorPosID
   inner join ELBELORKontokorrent k with (readuncommitted) on k.Mandant = b.Mandant and k.Kto = b.A0Empfaenger
   left join abaVerfuegbarkeitKontokorrent verfk with (readuncommitted) on verfk.Mandant = k.Mandant
        and isnull(verfk.Kto, k.Kto) = k.Kto and isnull(verfk.Kundengruppe, k.Gruppe) = k.Gruppe
       and isnull(verfk.Kennzeichen, b.Belegkennzeichen) = b.Belegkennzeichen where b.Mandant = @Mandant
and ba.GGBestellt = -1 and ba.GGBestelltWirkung = 1 and v.GGErfuellt = 0 and vp.GGErfuellt = 0
and vp.GGBestellt > (vp.GGGeliefert - vp.GGRetour)
and bp.Artikelnummer = @artikelnummer and bp.AuspraegungID = @auspraegungId";

            // A belId of 0 means all documents, so the filter is appended only for a real document
            // ID.
            if (belId != 0)
            {
                sql += " and b.BelId = @belId";
            }

            // The style-104 conversion of GETDATE cuts off the time, so dates in the past become
            // today at midnight. For example, a line due yesterday is returned and sorted as due
            // today, while a line due next week keeps its date. Lines with the same effective date
            // are then ordered by priority, lowest first.
            sql += @")
select cte.BelID, cte.BelPosID
   , case when cte.Liefertermin < CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 104), 104) then CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 104), 104) else cte.Liefertermin end Liefertermin
   , cte.Artikelnummer, cte.AuspraegungID
from cte where cte.LfdNr = 1
order by case when cte.Liefertermin < CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 104), 104) then CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 104), 104) else cte.Liefertermin end, isnull(cte.Prioritaet, 999)";
            // The belId value is always bound, but it only matters when the filter clause above
            // was added.
            return GenericDeviceDapper.Query<AbfBelegPosition>(mandant.MainDevice, sql, new { Mandant = mandant.Id, artikelnummer, auspraegungId, belId });
        }
    }
}
