/*
 * Keeps per-user favourite entries, keyed by Mandant, UserName and Typ, in
 * abaMdeBelegartenUserFavoriten. Save replaces a row by deleting its ID and inserting the item,
 * and it appends the item after the highest existing SortierIndex when the item's index is 0. Get
 * returns a user's entries in ascending SortierIndex order. Exists passes a query on Mandant,
 * UserName, Typ and Kennzeichen to DapperIntegration.Exists.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Extensions.Data;
using belnetor.MdeNext.Data;

namespace belnetor.Mde.Next.Data
{
    public static class BelegartenUserFavoritenData
    {
        /// <summary>
        /// The table name as it is also written literally in the queries of this class.
        /// </summary>
        public const string TableFavoriten = "abaMdeBelegartenUserFavoriten";
        const string _clauseId = "ID = @ID";

        const string _clause = "Mandant = @Mandant and UserName = @UserName and Typ = @Typ";

        /// <summary>
        /// The old row is deleted first so that the max lookup below does not count the item's own
        /// previous index; the delete and the insert both run in the caller's transaction.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, BelegartenUserFavoritenItem item)
        {
            Delete(conn, trans, item);

            //Wenn der Sortierindex 0 ist, muss er ans ende der Liste verschoben werden.
            if (item.SortierIndex == 0)
            {
                var sql = "select max(SortierIndex) as sortIndex from abaMdeBelegartenUserFavoriten where Mandant = @Mandant and UserName = @UserName and Typ = @Typ";
                // Example: with remaining indexes 1, 2 and 4 for this Mandant, user and Typ, the
                // max is 4 and the item gets SortierIndex 5.
                var x = conn.ExecuteScalar<short>(sql,
                                                  new
                                                  {
                                                      item.Mandant,
                                                      item.UserName,
                                                      item.Typ
                                                  }, trans);
                item.SortierIndex = (short)(x + 1);
            }

            // The insert runs only after the index is settled, so the stored row carries its final
            // SortierIndex.
            DapperIntegration.Insert(conn, item, trans);
        }

        /// <summary>
        /// The query matches on four key columns, and the collection is handed to
        /// DapperIntegration.Exists as its parameter source.
        /// </summary>
        public static bool Exists(IDbConnection conn, IDbTransaction trans,
                                    IEnumerable<BelegartenUserFavoritenItem> item)
        {
            string sql = "select * from abaMdeBelegartenUserFavoriten where Mandant = @Mandant and UserName = @UserName and Typ = @Typ and Kennzeichen = @Kennzeichen";

            return DapperIntegration.Exists(conn, sql, item, trans);
        }

        public static IEnumerable<BelegartenUserFavoritenItem> Get(System.Data.IDbConnection conn,
                                                                   System.Data.IDbTransaction trans, short manId, string userName, short typ)
        {
            // The ascending SortierIndex order places entries appended by Save with index 0 at the
            // end.
            var sql = "select * from abaMdeBelegartenUserFavoriten where Mandant = @Mandant and UserName = @UserName and Typ = @Typ order by SortierIndex";

            return conn.Query<BelegartenUserFavoritenItem>(sql,
                                                           new
                                                           {
                                                               Mandant = manId,
                                                               UserName = userName,
                                                               Typ = typ
                                                           }, trans);
            
        }

        /// <summary>
        /// Deletes by ID only, so all other fields of item are ignored, and an ID that does not
        /// exist deletes nothing.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, BelegartenUserFavoritenItem item)
        {
            const string sql = "delete from abaMdeBelegartenUserFavoriten where ID = @ID";

            conn.Execute(sql,
                         new
                         {
                             item.ID
                         }, trans);
            
        }
    }
}
