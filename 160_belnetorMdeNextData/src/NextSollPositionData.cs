/*
 * Passes the request object's properties as parameters to the stored procedure
 * abaspMDEGetNextPosition and maps each returned row.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
  public static class NextSollPositionData
  {
    public static IEnumerable<NextSollPositionItem> Get(IDbConnection conn, IDbTransaction trans,
      NextSollPositionRequestItem request)
    {
      return conn.Query<NextSollPositionItem>("abaspMDEGetNextPosition", request, transaction: trans,
          commandType: CommandType.StoredProcedure);
    }
  }
}
