/*
 * Returns the customer-specific settings row for one article variant, falling back to a row stored
 * for Kunde '*' when the account has none.
 */
using System.Data;
using System.Linq;
using belnetor.MdeNext.Data;
using Dapper;

namespace belnetor.Mde.Next.Data
{
    public static class ArtikelKundenData
    {
        public static belnetor.MdeNext.Data.ArtikelKundenItem Get(IDbConnection conn, IDbTransaction transaction, short manId, string kto, string artikelnummer, int auspraegungId)
        {
            // Both the account row and the '*' row can match; QueryFirstOrDefault takes the first
            // row after the descending sort on Kunde, which is the account row when its value
            // sorts above '*'. With no match the result is null.
            var sql = "select * from ELBELORArtikelKunden where Mandant = @manId and (Kunde = @kto or Kunde = '*') and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId order by Kunde desc";

            return conn.QueryFirstOrDefault<belnetor.MdeNext.Data.ArtikelKundenItem>(sql,
                                                                     new
                                                                     {
                                                                         manId,
                                                                         kto,
                                                                         artikelnummer,
                                                                         auspraegungId
                                                                     }, transaction);
        }
    }
}
