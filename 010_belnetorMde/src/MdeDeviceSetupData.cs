/*
 * Maps rows of abaMdeGeraeteSetup onto MdeDeviceSetup, which holds a CAB file with a four-part
 * version, a comment and a validity range. Rows are read through Dapper and saved through the
 * shared SqlBuilder upsert.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Data;
using Dapper;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
    public class MdeDeviceSetup
    {
        public Int32 ID { get; set; }
        public Int16 CabMajor { get; set; }
        public Int16 CabMinor { get; set; }
        public Int16 CabBuild { get; set; }
        public Int16 CabRevision { get; set; }
        public byte[] CabFile { get; set; }
        public string Kommentar { get; set; }
        public DateTime? GueltigVon { get; set; }
        public DateTime? GueltigBis { get; set; }
    }

    public static class MdeDeviceSetupData
    {
        private const string _clause = "Id = @Id";

        /// <summary>
        /// Filters on a fixed AppName, so setups of other apps stored in the same table are never
        /// returned. T lets callers map onto a subclass of MdeDeviceSetup.
        /// </summary>
        public static IEnumerable<T> GetDeviceSetups<T>(IDbConnection conn) where T : MdeDeviceSetup
        {
            var sql = "select * from abaMdeGeraeteSetup with (readuncommitted) where AppName = 'MDE Belege'";

            return conn.Query<T>(sql, null);
        }

        /// <summary>
        /// Looks up by Id without the AppName filter. An unknown id yields null.
        /// </summary>
        public static T GetDeviceSetup<T>(IDbConnection conn, int id)  where T : MdeDeviceSetup
        {
            var sql = "select * from abaMdeGeraeteSetup with (readuncommitted) where Id = @Id";

            return conn.QueryFirstOrDefault<T>(sql, new { Id = id });
        }
        /// <summary>
        /// The upsert statement is built from MdeDeviceSetup's properties, matching on Id, and runs
        /// inside the caller's transaction.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeDeviceSetup item)
        {
            var sql = SqlBuilder.GetSqlUpsertString<MdeDeviceSetup>(conn, trans, "abaMdeGeraeteSetup", _clause, null, "ID", useTransaction: true);

            conn.Execute(sql, item, trans);
        }
    }
}
