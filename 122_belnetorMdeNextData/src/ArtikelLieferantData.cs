/*
 * Returns the supplier-specific settings row for one article variant, falling back to a row stored
 * for Lieferant '*' when the supplier account has none.
 */
using System.Data;
using System.Dynamic;
using System.Linq;
using Dapper;
using belnetor.MdeNext.Data;

namespace belnetor.Mde.Next.Data
{
    public static class ArtikelLieferantData
    {
        public static ArtikelLieferantItem Get(IDbConnection conn, IDbTransaction trans, short manId, string kto, string artikelnummer, int auspraegungId)
        {
            // The descending sort on Lieferant decides whether the supplier's own row or the '*'
            // row comes first; QueryFirstOrDefault then returns that row, or null when neither
            // exists.
            var sql = "select * from ELBELORArtikelLieferant where Mandant = @manId and (Lieferant = @kto or Lieferant = '*') and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId order by Lieferant desc";

            return conn.QueryFirstOrDefault<ArtikelLieferantItem>(sql,
                                                               new
                                                               {
                                                                   manId,
                                                                   kto,
                                                                   artikelnummer,
                                                                   auspraegungId
                                                               }, trans);

        }
    }
}
