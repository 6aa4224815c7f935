/*
 * Lists the document types flagged by a user field in the sales (KHKVKBelegarten) or purchase
 * (KHKEKBelegarten) type table, with code and description, sorted by code. The four public methods
 * differ only in the table and flag field they pass to one shared query.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Artikelschnellerfassung.Entities;
using Dapper;

namespace belnetor.Artikelschnellerfassung.Data
{
    /// <summary>
    /// The document types of the quick article entry: source types (USER_ArtikelschnellerfassungQuelle) whose positions
    /// make the history, target types (USER_ArtikelschnellerfassungZiel) the history is taken into.
    /// </summary>
    public static class BelegartenData
    {
        /// <summary>
        /// Table and field are concatenated into the SQL, so only the fixed pairs below reach it; a
        /// type counts as flagged when the field holds -1.
        /// </summary>
        private static IEnumerable<BelegartItem> Get(IDbConnection conn, IDbTransaction trans, string table, string field) =>
            conn.Query<BelegartItem>("SELECT Kennzeichen, Bezeichnung FROM " + table + " WHERE " + field + " = -1 ORDER BY Kennzeichen", null, trans);

        /// <summary>
        /// Target types come from the Ziel field, source types (used by the history) from the
        /// Quelle field.
        /// </summary>
        public static IEnumerable<BelegartItem> GetZielBelegartenVK(IDbConnection conn, IDbTransaction trans) => Get(conn, trans, "KHKVKBelegarten", "USER_ArtikelschnellerfassungZiel");
        public static IEnumerable<BelegartItem> GetZielBelegartenEK(IDbConnection conn, IDbTransaction trans) => Get(conn, trans, "KHKEKBelegarten", "USER_ArtikelschnellerfassungZiel");
        public static IEnumerable<BelegartItem> GetQuellBelegartenVK(IDbConnection conn, IDbTransaction trans) => Get(conn, trans, "KHKVKBelegarten", "USER_ArtikelschnellerfassungQuelle");
        public static IEnumerable<BelegartItem> GetQuellBelegartenEK(IDbConnection conn, IDbTransaction trans) => Get(conn, trans, "KHKEKBelegarten", "USER_ArtikelschnellerfassungQuelle");
    }
}
