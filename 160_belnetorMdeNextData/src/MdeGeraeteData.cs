/*
 * Keeps one registry row per device and app, keyed by MachineID and app name, which is compared in
 * lower case on both sides so "Scan" and "scan" address the same row. RefreshUsageDetails stamps
 * the last login, user and document type, and GetUsedMdeDevices filters on those same fields.
 */
using System;
using System.Collections.Generic;
using System.Data;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public class MdeGeraeteData
    {
        public const string TableGeraete = "abaMdeGeraete";
        private const string _clause = "MachineID = @MachineID and LOWER(AppName) = @AppName";

        public static MDEGeraeteItem Get(IDbConnection conn, IDbTransaction trans, string machineId, string appName)
        {
            var sql = $"select * from {TableGeraete} where {_clause}";
            return conn.QueryWithUserFieldsFirstOrDefault<MDEGeraeteItem>(sql, new { MachineID = machineId, AppName = appName.ToLower() }, trans);
        }

        public static IEnumerable<MDEGeraeteItem> GetUsedMdeDevices(IDbConnection conn, IDbTransaction trans, string mdeUser, string mdeBelegart)
        {
            // A device counts as active when it logged in within the last five minutes. A device
            // with no login date counts as logged in at the current time and is therefore always
            // included.
            var sql = "select * from abaMdeGeraete where Bearbeiter = @mdeUser and MdeKennzeichenLetzteVerwendung = @mdeBelegart and isnull(DatumLetzteAnmeldung, GetDate()) >= DateAdd(MINUTE, -5, GetDate())";

            return conn.Query<MDEGeraeteItem>(sql, new { mdeUser, mdeBelegart }, trans);
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, MDEGeraeteItem item)
        {
            // Deleting first turns Save into an upsert for the same machine and app inside the
            // caller's transaction.
            Delete(conn, trans, item);
            conn.Insert(trans, item);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, MDEGeraeteItem item)
        {
            var sql = $"delete from abaMdeGeraete where {_clause};";
            conn.Execute(sql, new { item.MachineID, AppName = item.AppName.ToLower() }, trans);
        }

        public static void RefreshUsageDetails(IDbConnection conn, IDbTransaction trans, string machineId, string appName, string mdeUser, string mdeBelegart)
        {
            // If no row matches, nothing is updated and no row is created.
            var sql = $"update abaMdeGeraete set DatumLetzteAnmeldung = GetDate(), Bearbeiter = @mdeUser, MdeKennzeichenLetzteVerwendung = @mdeBelegart where {_clause};";
            conn.Execute(sql, new { MachineID = machineId, AppName = appName.ToLower(), mdeUser, mdeBelegart }, trans);
        }
    }
}
