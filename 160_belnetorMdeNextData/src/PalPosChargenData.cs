/*
 * Loads the batch lines of every position of one shipping unit and year, and joins each batch to
 * its master row to add the expiry date. Batches without a master row still appear, with no expiry
 * date.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;
using belnetor.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{

    public static class PalPosChargenData
    {
        public static IEnumerable<PalettenPosChargenItem> Get(IDbConnection conn, IDbTransaction? trans, short manId, long versandeinheit, short belegJahr)
        {
            var sql = @"select ppc.Mandant, ppc.Versandeinheit, ppc.Belegjahr, ppc.StID, ppc.Charge, ppc.Menge 
  , ppc.AnzeigeIndex, ppc.LfdNummerInCharge, ppc.LfdNummerInArtikelCharge, c.Verfallsdatum 
from abaPalettenPosChargen ppc with(readuncommitted) 
inner join abaPalettenPos pp  with(readuncommitted)   
on ppc.Mandant = pp.Mandant 
and ppc.Versandeinheit = pp.Versandeinheit 
and ppc.Belegjahr = pp.Belegjahr 
and ppc.StID = pp.StID 
left join ELBELORChargen c with(readuncommitted)   
  on pp.Mandant = c.Mandant
  and pp.Artikelnummer = c.Artikel
  and ppc.Charge = c.Charge";
            // This condition extends the ON clause of the left join on ELBELORChargen, so it must
            // be appended before the where clause is added. When HasRvb is false, batches match by
            // article and batch only.
            if (DatabaseState.HasRvb)
            {
                sql += " and pp.AuspraegungID = c.AuspraegungID";
            }
            sql += " where ppc.Mandant = @manId and ppc.Versandeinheit = @versandeinheit and ppc.Belegjahr = @belegJahr";

            return conn.Query<PalettenPosChargenItem>(sql, param: new { manId, versandeinheit, belegJahr }, transaction: trans);
        }
    }
}
