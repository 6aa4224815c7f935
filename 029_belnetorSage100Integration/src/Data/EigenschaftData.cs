/*
 * Reads and upserts property rows, from abaEigenschaften unless a different table is set. The
 * parameterless Get loads every row of the table in the static _table field and keys each one as
 * Mandant::Typ::Eigenschaft::Bereich. The filtering overloads set _table and load under
 * _tableLock, so the table chosen and the read stay paired across threads. Save first makes sure
 * an EigenschaftEigenschaftData entry exists for the property, then upserts the row.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Sage100.Integration.Data
{
    public class EigenschaftData
    {
        private static readonly ConcurrentDictionary<string, Dictionary<string, EigenschaftItem>> _cache = new ConcurrentDictionary<string, Dictionary<string, EigenschaftItem>>();
        private static string _table;
        private static readonly object _tableLock = new object();

        public static Dictionary<string, EigenschaftItem> Get(IDbConnection conn, IDbTransaction trans)
        {
            Dictionary<string, EigenschaftItem> dict;
            // Until an overload has set _table, abaEigenschaften is read; with (readuncommitted)
            // lets the read see uncommitted rows without waiting on locks.
            var sql = "select * from " + (!string.IsNullOrWhiteSpace(_table) ? _table : "abaEigenschaften") + " with (readuncommitted) ";

            // ToDictionary throws if two rows share all four key parts; for example Mandant 1, Typ
            // 2, Eigenschaft 5 and Bereich "A" give the key "1::2::5::A".
            dict = conn.Query<EigenschaftItem>(sql, null, trans, true)
                       .ToDictionary(b => string.Format("{0}::{1}::{2}::{3}", b.Mandant, b.Typ, b.Eigenschaft, b.Bereich),
                                     b => b);


            return dict;
        }

        public static IEnumerable<EigenschaftItem> Get(IDbConnection conn, IDbTransaction trans, Int16 manId,
                                                       Int32 eigenschaft, String bereich, String table = "abaEigenschaften")
        {
            Dictionary<string, EigenschaftItem> dictionary;
            lock (_tableLock)
            {
                // A blank table name keeps whichever table was set last rather than going back to
                // the default.
                if (!string.IsNullOrWhiteSpace(table))
                    _table = table;

                dictionary = Get(conn, trans);
            }

            // Rows with Mandant 0 apply to every Mandant, and Bereich "*" applies to every
            // Bereich; for example manId 3 with Bereich "X" matches rows whose Mandant is 0 or 3
            // and whose Bereich is "X" or "*".
            return dictionary.Values.Where(e => (e.Mandant == 0 || e.Mandant == manId) && e.Eigenschaft == eigenschaft &&
                                                (e.Bereich == bereich || e.Bereich == "*"));
        }

        public static IEnumerable<EigenschaftItem> Get(IDbConnection conn, IDbTransaction trans, Int16 manId,
                                                       String bereich, String table = "abaEigenschaften")
        {
            Dictionary<string, EigenschaftItem> dictionary;
            lock (_tableLock)
            {
                if (!string.IsNullOrWhiteSpace(table))
                    _table = table;

                dictionary = Get(conn, trans);
            }

            // The same Mandant and Bereich rules as the overload above, but rows of every
            // Eigenschaft are returned.
            return dictionary.Values.Where(e => (e.Mandant == 0 || e.Mandant == manId) &&
                                                (e.Bereich == bereich || e.Bereich == "*"));
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, EigenschaftItem item)
        {
            var eigenschaftEigenschaft = EigenschaftEigenschaftData.Get(conn, trans, item.Eigenschaft);
            // A missing entry, or one with Eigenschaft 0, counts as absent; the new entry takes
            // its Bezeichnung from the item.
            if (eigenschaftEigenschaft == null || eigenschaftEigenschaft.Eigenschaft == 0)
                EigenschaftEigenschaftData.Save(conn, trans, new EigenschaftEigenschaftItem { Eigenschaft = item.Eigenschaft, Bezeichnung = item.Bezeichnung });

            // The upsert always targets abaEigenschaften, whatever table Get last used, and
            // matches on the same four columns that make up the dictionary key.
            var sql = SqlBuilder.GetSqlUpsertString<EigenschaftItem>(conn, trans, "abaEigenschaften", "Mandant = @Mandant and Typ = @Typ and Eigenschaft = @Eigenschaft and Bereich = @Bereich");

            conn.Execute(sql, item, trans);
        }
    }
}
