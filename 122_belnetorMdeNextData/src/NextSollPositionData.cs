/*
 * Gets the next target positions from the stored procedure abaspMDEGetNextPosition, passing the
 * request object's properties as its parameters, within the caller's transaction.
 */
using System.Collections.Generic;
using Dapper;
using System.Data;


namespace belnetor.Mde.Next.Data
{
    public static class NextSollPositionData
    {
        public static IEnumerable<NextSollPositionItem> Get(IDbConnection conn, IDbTransaction trans,NextSollPositionRequestItem request)
        {
            return conn.Query<NextSollPositionItem>("abaspMDEGetNextPosition", request, commandType: CommandType.StoredProcedure, transaction: trans);
        }
    }
}
