/*
 * Creates, stores and reloads print-job header rows in abaDruckJob. Create stamps the client, user
 * and local current time, Insert writes the row and copies the new identity into Id, and Get reads
 * one row back by id.
 */
using belnetor.Shared.FromSage;
using System.Linq;
using System.Data;
using Dapper;

namespace belnetor.Shared.Data
{
    public static class DruckJobData
    {
        public static DruckJobItem Create(short manId, string benutzer)
        {
            return new DruckJobItem()
            {
                Mandant = manId,
                Benutzer = benutzer,
                Datum = System.DateTime.Now
            };
        }



        public static void Insert(IDbConnection conn, IDbTransaction trans, DruckJobItem item)
        {
            const string sql = "insert into abaDruckJob (Mandant, Benutzer, Datum) values (@Mandant, @Benutzer, @Datum); select SCOPE_IDENTITY();";
            // Both statements run in one batch so SCOPE_IDENTITY returns this insert's identity.
            // ExecuteScalar<int> converts that numeric result to int.
            item.Id = conn.ExecuteScalar<int>(sql, item, trans);
        }

        public static DruckJobItem Get(IDbConnection conn, IDbTransaction trans, int id)
        {
            const string query = "select * from abaDruckJob with (readuncommitted) where Id=@Id";
            return conn.QueryWithUserFieldsFirstOrDefault<DruckJobItem>(query, new { Id = id }, trans);
        }

    }
}
