/*
 * Sums the reported quantity in ELBELORPpsRueckmeldungen for one client, article, variant,
 * document position and type. It reads uncommitted rows inside the caller's transaction.
 */
using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data
{
    public static class PPSRueckmeldungenData
    {
        public static decimal GetGemeldeteMenge(IDbConnection conn, IDbTransaction trans,
                short manId,
                int faBelId,
                int faBelPosId,
                string artikelnummer,
                int auspraegungId,
                short typ)
        {
            // SUM over no matching rows gives SQL NULL, and Dapper's ExecuteScalar<decimal> turns
            // a database null into 0, so a position with no reports yields 0.
            var sql = @"select sum(r.Menge) as Menge from ELBELORPpsRueckmeldungen r with (readuncommitted)
where r.Mandant = @manId and r.Artikelnummer = @artikelnummer and r.AuspraegungID = @auspraegungId and r.BelID = @faBelId and r.BelPosID = @faBelPosId and r.Typ = @typ";

            return conn.ExecuteScalar<decimal>(sql, param: new {
                manId,
                faBelId,
                faBelPosId,
                artikelnummer,
                auspraegungId,
                typ
            }, transaction: trans);
        }
    }
}
