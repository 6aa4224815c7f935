/*
 * Returns the ELBELORArtikelLieferant row for one supplier account, article and variant of a
 * Mandant, or null when none exists; if several match, the first is used.
 */
using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data;

public static class ArtikelLieferantData
{
    public static ArtikelLieferantItem? Get(IDbConnection conn, IDbTransaction trans, short manId, string kto, string artikelnummer, int auspraegungId)
    {
        var sql = "select * from ELBELORArtikelLieferant where Mandant = @manId and Lieferant = @kto and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";
        return conn.QueryFirstOrDefault<ArtikelLieferantItem>(sql,
            new
            {
                manId,
                kto,
                artikelnummer,
                auspraegungId,
            },
            trans);
    }
}
