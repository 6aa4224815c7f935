/*
 * Reads and saves rows of abaMdeGeraete, always limited to AppName 'MDE Belege'. The reads use
 * readuncommitted hints and no transaction, so they can see rows that are not yet committed. Save
 * upserts a device by MachineId within the caller's transaction.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
    public static class MdeDeviceData
    {
        private const string _clause = "MachineId = @MachineId and AppName = 'MDE Belege'";

        public static IEnumerable<T> GetDevices<T>(IDbConnection conn) where T : MdeDevice
        {
            // This returns every device of the app, regardless of the MachineId.
            return conn.Query<T>("select * from abaMdeGeraete with (readuncommitted) where AppName = 'MDE Belege'");
        }

        public static T GetDevice<T>(IDbConnection conn, string machineId) where T : MdeDevice
        {
            // Returns null when no device with this MachineId exists for the app.
            return conn.QueryFirstOrDefault<T>("select * from abaMdeGeraete with (readuncommitted) where MachineId = @MachineId and AppName = 'MDE Belege'", new { MachineId = machineId });
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, MdeDevice item)
        {
            // The fixed AppName in _clause is part of the upsert match, so the same MachineId
            // under another app name is not touched.
            string statement = SqlBuilder.GetSqlUpsertString<MdeDevice>(
                conn, trans, "abaMdeGeraete", _clause, null, "MachineId", userDefined:true);
            conn.Execute(statement, item, trans);
        }

    }
}
