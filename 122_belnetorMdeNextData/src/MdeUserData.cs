using belnetor.Extensions.Data;
using Dapper;
using System.Data;

namespace belnetor.Mde.Next.Data
{
    public static class MdeUserData
    {
        public const string TableMdeUser = "abaMdeUser";
        /// <summary>
        /// Only updates; a user not yet in the table is not inserted.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeUserItem item)
        {
            conn.Update(item, trans);
        }
    }
}
