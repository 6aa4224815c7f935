/*
 * Describes one syncable table for callers. It holds the table's name, item type, HierarchieLevel,
 * ignored bulk properties and flags that exclude it online, offline or from sync. It also holds
 * delegates that act on rows through a supplied connection and transaction.
 */
using System;
using System.Collections.Generic;

namespace belnetor.Extensions.DataSync
{
    public class SyncItemDefinition
    {
        public Action<System.Data.IDbConnection, System.Data.IDbTransaction, object> SyncClearTableCallback;
        public Action<System.Data.IDbConnection, System.Data.IDbTransaction, object> SyncDeleteCallBack;
        public Action<System.Data.IDbConnection, System.Data.IDbTransaction, object> SyncUpsertCallBack;
        public Action<System.Data.IDbConnection, System.Data.IDbTransaction, object> SyncInsertCallBack;
        public Func<System.Data.IDbConnection, System.Data.IDbTransaction, object> SyncSelectCallBack;
        /// <summary>
        /// The key-based select receives a dictionary of key values; the clause-based select below
        /// takes the same dictionary plus a string clause.
        /// </summary>
        public Func<System.Data.IDbConnection, System.Data.IDbTransaction, Dictionary<string, object>, object> SelectByKeyCallBack;
        public Func<System.Data.IDbConnection, System.Data.IDbTransaction, Dictionary<string, object>, string, object> SelectByClauseCallBack;
        public Action<System.Data.IDbConnection, System.Data.IDbTransaction, object> UpsertObjectCallBack;
        public Action<System.Data.IDbConnection, System.Data.IDbTransaction, object> DeleteObjectCallBack;


        public string Table { get; set; }
        public Type ItemType { get; set; }
        public short HierarchieLevel { get; set; }
        public string BulkIgnoreProperties { get; set; }
        public bool IgnoreOnline { get; set; }
        public bool IgnoreOffline { get; set; }
        public bool IgnoreBySync { get; set; }
    }
}
