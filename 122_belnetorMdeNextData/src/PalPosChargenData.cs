/*
 * Loads the batch lines of one shipping unit and document year. Each line is joined to its pallet
 * position to reach the article number, and to the batch master to get the expiry date. Every
 * table is read with readuncommitted, so rows written by other open transactions can be seen.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Mde.Next.Data
{
    public static class PalPosChargenData
    {
        public static IEnumerable<PalettenPosChargenItem> Get(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr)
        {
            // The left join keeps batch lines that have no matching batch master row; their
            // Verfallsdatum then comes back null.
            var sql = "select ppc.Mandant, ppc.Versandeinheit, ppc.Belegjahr, ppc.StID, ppc.Charge, ppc.Menge " +
                " , ppc.AnzeigeIndex, ppc.LfdNummerInCharge, ppc.LfdNummerInArtikelCharge, c.Verfallsdatum " +
                " from abaPalettenPosChargen ppc with(readuncommitted) " +
                " inner join abaPalettenPos pp  with(readuncommitted) " +
                "   on ppc.Mandant = pp.Mandant and ppc.Versandeinheit = pp.Versandeinheit and ppc.Belegjahr = pp.Belegjahr and ppc.StID = pp.StID " +
                " left join ELBELORChargen c with(readuncommitted) " +
                "   on pp.Mandant = c.Mandant and pp.Artikelnummer = c.Artikel and ppc.Charge = c.Charge";

            // When DatabaseState.HasRvb is set, the batch must also match the position's
            // AuspraegungID. This extends the left join's ON clause, so it has to be appended
            // before the where clause below.
            if (DatabaseState.HasRvb)
                sql += " and pp.AuspraegungID = c.AuspraegungID";

            sql += " where ppc.Mandant = @manId and ppc.Versandeinheit = @versandeinheit and ppc.Belegjahr = @belegJahr";
            return conn.Query<PalettenPosChargenItem>(sql, new { manId, versandeinheit, belegJahr }, trans);            
        }
    }
}
