/*
 * Finds the single best-matching row of abaArtikelKundenRestlaufzeiten for a customer account and
 * article. It first reads the account's group from ELBELORKontokorrent, then selects rows whose
 * customer, customer group, article and article group each equal the given value or are null or
 * '*', and keeps the first row after a descending sort on article, article group, customer and
 * customer group; null is returned when nothing matches.
 */
using belnetor.Data;
using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data;

public static class ArtikelKundenRestlaufzeitData
{
    public static ArtikelKundenRestlaufzeitenItem? Get(IDbConnection conn, IDbTransaction trans, short manId, string kto, string artikel, string artikelgruppe)
    {
        string sql;
        sql = "select gruppe from ELBELORKontokorrent where Mandant = @manId and Kto = @kto";
        // When the account has no row the group is null, and then only rows with a wildcard
        // Kundengruppe can match.
        var ktog = conn.ExecuteScalar<string>(sql, new { manId, kto }, trans);

        sql = "select top 1 * from abaArtikelKundenRestlaufzeiten r with(readuncommitted) where r.Mandant = @manId and (isnull(r.Kundennummer, '*') = '*' or r.Kundennummer = @kto) and (isnull(r.Kundengruppe, '*') = '*' or r.Kundengruppe = @ktogruppe) and (isnull(r.Artikelnummer, '*') = '*' or r.Artikelnummer = @artikel) and (isnull(r.Artikelgruppe, '*') = '*' or r.Artikelgruppe = @artikelgruppe) order by r.Artikelnummer desc, r.Artikelgruppe desc, r.Kundennummer desc, r.Kundengruppe desc";
        if (conn.DBEngine() == DatabaseEngine.MySQL)
        {
            // For MySQL, top 1 becomes a trailing limit 1, isnull becomes ifnull and the table
            // hint is removed.
            sql = sql.Replace("select top 1", "select");
            sql = sql.Replace("isnull(", "ifnull(");
            sql = sql.Replace("with(readuncommitted)", "");
            sql += " limit 1";
        }

        return conn.QueryFirstOrDefault<ArtikelKundenRestlaufzeitenItem>(sql,
            new
            {
                manId,
                kto,
                ktogruppe = ktog,
                artikel,
                artikelgruppe,
            },
            trans);
    }
}
