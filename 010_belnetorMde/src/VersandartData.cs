/*
 * Reads and upserts shipping types in abaVersandarten for each client. The reads use
 * readuncommitted hints, and Save builds an upsert keyed by Mandant and Versandart within the
 * caller's transaction.
 */
using System.Collections.Generic;
using Dapper;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
    public static class VersandartData
    {
        private const string _clause = "Mandant = @Mandant and Versandart = @Versandart";

        public static IEnumerable<VersandartItem> Get(IDbConnection conn, IDbTransaction tran, short manId)
        {
            // Returns all shipping types of the client, or an empty sequence when there are none.
            return conn.Query<VersandartItem>(
            "select * from abaVersandarten with (readuncommitted) where Mandant = @Mandant",
            new { Mandant = manId }, tran);
        }

        public static VersandartItem Get(IDbConnection conn, IDbTransaction tran, short manId, string versandart)
        {
            // Returns null when the client has no shipping type with this name.
            return conn.QueryFirstOrDefault<VersandartItem>(
            "select * from abaVersandarten with (readuncommitted) where Mandant = @Mandant and Versandart = @versandart",
            new { Mandant = manId, Versandart = versandart }, tran);
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, VersandartItem item)
        {
            // _clause supplies the match for the upsert, so saving an item with an existing
            // Mandant and Versandart pair updates that row instead of adding a second one.
            string statement = SqlBuilder.GetSqlUpsertString<VersandartItem>(
                conn, trans, "abaVersandarten", _clause, null, null, true);
            conn.Execute(statement, item, trans);
        }
    }

    /// <summary>
    /// Versendungsart is a nullable enum, so a NULL column maps to null; GruppenTyp starts at 0.
    /// </summary>
    public class VersandartItem
    {
        public short Mandant { get; set; }
        public string Versandart { get; set; }
        public string Versender { get; set; }
        public MdeVersendungsart? Versendungsart { get; set; }
        public int GruppenTyp { get; set; } = 0;
    }
}
