// Own missing class of belnetor.Disposition, named by the build engines of 052: writes the results of a planning run
// (one row per saved document or planning batch) to abaDisDisponierenResult on the caller's connection and transaction.
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Disposition
{
    public static class DisponierenResultData
    {
        /// <summary>
        /// Inserts the results under the session id; session 0 draws the next session of the company. Each item gets the
        /// company and the session it was written under.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, short mandant, List<DisponierenResultItem> items, int sessionId)
        {
            if (items.Count == 0)
                return;

            if (sessionId == 0)
                sessionId = conn.ExecuteScalar<int>("select isnull(max(SessionId), 0) + 1 from abaDisDisponierenResult where Mandant = @mandant", new { mandant }, trans);

            const string sql = "insert into abaDisDisponierenResult (Mandant, SessionId, DispoTyp, HauptId, Benutzer, Datum) values (@Mandant, @SessionId, @DispoTyp, @HauptId, @Benutzer, @Datum)";
            foreach (var item in items)
            {
                item.Mandant = mandant;
                item.SessionId = sessionId;
                conn.Execute(sql, new { item.Mandant, item.SessionId, DispoTyp = (short)item.DispoTyp, item.HauptId, item.Benutzer, item.Datum }, trans);
            }
        }
    }
}
