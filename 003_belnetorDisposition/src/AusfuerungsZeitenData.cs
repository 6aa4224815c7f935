/*
 * Writes execution-time records through Dapper: Insert adds an AusfuerungsZeitenItem row directly,
 * while LogStart, LogEnde and LogMemo call stored procedures with Mandant, Bezeichnung and
 * StartZeit. LogStart returns the timestamp it sent so callers can pass the same value to LogEnde
 * and LogMemo. Every call uses the caller's transaction and a command timeout of zero, which means
 * no time limit.
 */
using Dapper;
using System;
using System.Data;

namespace belnetor.Disposition
{
    public static class AusfuerungsZeitenData
    {
        public static void Insert(IDbConnection conn, IDbTransaction trans, AusfuerungsZeitenItem item)
        {
            var sql =  "insert into abaDisAusfuerungsZeiten (Mandant,Bezeichnung,StartZeit,EndeZeit,DauerSec,DauerMin) values " +
                                   "(@Mandant,@Bezeichnung,@StartZeit,@EndeZeit,@DauerSec,@DauerMin)";
            conn.Execute(sql, item, transaction: trans, commandTimeout: 0);
        }

        public static void LogEnde(this IDbConnection conn, IDbTransaction trans, short mandant, string bezeichnung, DateTime start)
        {
            // EndeZeit is read from the local clock at call time, like StartZeit in LogStart.
            conn.Execute("abaProcDisAusfuerungsZeitenEnde", new { Mandant = mandant, Bezeichnung = bezeichnung, StartZeit = start, EndeZeit = DateTime.Now }, transaction: trans, commandTimeout: 0, commandType: CommandType.StoredProcedure);
        }

        public static DateTime LogStart(this IDbConnection conn, IDbTransaction trans, short mandant, string bezeichnung)
        {
            var start = DateTime.Now;
            conn.Execute("abaProcDisAusfuerungsZeitenBeginn", new { Mandant = mandant, Bezeichnung = bezeichnung, StartZeit = start }, transaction: trans, commandTimeout: 0, commandType: CommandType.StoredProcedure);
            return start;
        }

        public static void LogMemo(this IDbConnection conn, IDbTransaction trans, short mandant, string bezeichnung, DateTime start, string memo)
        {
            conn.Execute("abaProcDisAusfuerungsZeitenMemo", new { Mandant = mandant, Bezeichnung = bezeichnung, StartZeit = start, Memo = memo }, transaction: trans, commandTimeout: 0, commandType: CommandType.StoredProcedure);
        }
    }
}
