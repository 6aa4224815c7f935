/*
 * Reads pre-order documents from the view abaVwVorbestellbelegeOhneBestellbelege, either one
 * document by client and id or the ids to process.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Vorbestellbeleg
{
    using belnetor.Shared.Data;
    using Dapper;
    using System.Collections.Generic;
    using System.Data;

    public static class VorbestellbelegData
    {
        public static Vorbestellbeleg Get(IDbConnection conn, IDbTransaction trans, short manId, int belId)
        {
            string sql = @"select * from abaVwVorbestellbelegeOhneBestellbelege
                            where Mandant = @Mandant and BelID = @belId";
            // Returns the single matching row for this client and document id.
            return conn.QueryWithUserFieldsFirstOrDefault<Vorbestellbeleg>(sql, param: new { Mandant = manId, belId }, trans);
        }
        public static IEnumerable<int> Get2Verarbeiten(IDbConnection conn, IDbTransaction trans, short manId, int[] belIds)
        {
            string sql = @"select BelID from abaVwVorbestellbelegeOhneBestellbelege
                            where Mandant = @Mandant";
            // A null or empty id array drops the id filter, so every document id of the client is
            // returned.
            if (belIds != null && belIds.Length > 0) sql += " and BelID IN @BelIDs";
            sql += " order by BelID";
            // The ids come back in ascending order because of the order by clause.
            return conn.QueryWithUserFields<int>(sql, param: new { Mandant = manId, belIds }, trans, true);
        }

    }
}
