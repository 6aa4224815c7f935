/*
 * Loads, upserts and deletes per-document-type position settings in
 * abaMdeBelegartenFreigabeEinstellungenPositionen, keyed by Mandant and Kennzeichen. Every read
 * calls InitializeAfterLoad, so each item remembers the key it was stored under. An upsert uses
 * that remembered key to delete the old row when the key was edited, then resets it. A wildcard
 * lookup also accepts rows of Mandant 0 and Kennzeichen patterns that contain '*'.
 */
using belnetor.Mde.Grundlagen;
using belnetor.Shared.Data;
using Dapper;
using System.Collections.Generic;
using System.Data;

namespace belnetor.Mde.Data
{
    public static class MdeBelegartenFreigabeEinstellungenPositionenData
    {
        private const string Table = "abaMdeBelegartenFreigabeEinstellungenPositionen";
        private static readonly string DeleteStatement = "DELETE FROM " + Table + " WHERE (Mandant = @Mandant) AND (Kennzeichen = @Kennzeichen)";
        /// <summary>
        /// This statement binds MandantLoad and KennzeichenLoad from the item. It therefore removes
        /// the row under the key the item was loaded with, not under its current key.
        /// </summary>
        private static readonly string DeleteStatementLoad = "DELETE FROM " + Table + " WHERE (Mandant = @MandantLoad) AND (Kennzeichen = @KennzeichenLoad)";
        private const string ClauseMandantPlatzhalter = "(Mandant = @Mandant OR Mandant = 0)";
        private const string Clause = "(Mandant = @Mandant) AND (Kennzeichen = @Kennzeichen)";
        /// <summary>
        /// The given Kennzeichen is matched against each stored pattern, with '*' turned into the
        /// SQL wildcard '%'. For example, a stored 'VK*' matches 'VK10', and rows of Mandant 0
        /// match any client.
        /// </summary>
        private const string ClausePlatzhalter = "(Mandant = @Mandant OR Mandant = 0) AND (@Kennzeichen LIKE REPLACE(Kennzeichen, '*', '%'))";
        private const string ClauseLoad = "(Mandant = @MandantLoad) AND (Kennzeichen = @KennzeichenLoad)";
        /// <summary>
        /// Descending Mandant places the client's own rows before the shared Mandant 0 rows, so
        /// QueryFirstOrDefault prefers the client-specific setting.
        /// </summary>
        private const string OrderPlatzhalter = "Mandant DESC, Kennzeichen DESC";

        public static MdeBelegartenFreigabeEinstellungenPositionenItem GetPositionenItem(IDbConnection conn, IDbTransaction trans, short mandantId, 
            string kennzeichen, bool platzhalterZulaessig)
        {
            // Without wildcards, only an exact key of the given client matches and Mandant 0 rows
            // are ignored.
            string sql = platzhalterZulaessig ? SelectPositionenStatement(ClausePlatzhalter) : SelectPositionenStatement(Clause);

            object parameters = new { Mandant = mandantId, Kennzeichen = kennzeichen };

            MdeBelegartenFreigabeEinstellungenPositionenItem item = conn
                .QueryFirstOrDefault<MdeBelegartenFreigabeEinstellungenPositionenItem>(sql, parameters, trans);

            // When no row matches, the method returns null and no initialization takes place.
            if (item == null)
                return null;
            item.InitializeAfterLoad();

            return item;
        }

        public static List<MdeBelegartenFreigabeEinstellungenPositionenItem> GetPositionenList(IDbConnection conn, IDbTransaction trans, short mandantId)
        {
            List<MdeBelegartenFreigabeEinstellungenPositionenItem> items = new List<MdeBelegartenFreigabeEinstellungenPositionenItem>();

            // This list uses the client filter only, so it holds both the client's rows and the
            // Mandant 0 rows, in the same order as the single lookup.
            string sql = SelectPositionenStatement(ClauseMandantPlatzhalter);
            object paramters = new { Mandant = mandantId };

            items.AddRange(conn
                .Query<MdeBelegartenFreigabeEinstellungenPositionenItem>(sql, paramters, trans));

            // Each item records its loaded key and starts with Dirty false.
            items.ForEach(p => p.InitializeAfterLoad());

            return items;
        }

        public static void UpsertPositionen(IDbConnection conn, IDbTransaction trans, MdeBelegartenFreigabeEinstellungenPositionenItem item)
        {
            // The primary key has changed. Delete the old record first, otherwise there would be two records.
            if (item.HasLoadValues() && item.HasPrimaryKeyChanged())
            {
                conn.Execute(DeleteStatementLoad, item, trans);
            }
            conn.Execute(UpsertPositionenStatement(Clause), item, trans);
            // The current key now becomes the loaded key, so a second upsert of the same item does
            // not delete anything again.
            item.InitializeAfterLoad();
        }

        public static void UpsertPositionen(IDbConnection conn, IDbTransaction trans, List<MdeBelegartenFreigabeEinstellungenPositionenItem> items)
        {
            // A null list does nothing. Items are written one after another in list order on the
            // same transaction.
            if (items == null)
                return;
            items.ForEach(p => UpsertPositionen(conn, trans, p));
        }

        public static void DeletePositionen(IDbConnection conn, IDbTransaction trans, MdeBelegartenFreigabeEinstellungenPositionenItem item)
        {
            // After the key was edited, the stored row is still under the old key, so the delete
            // uses the loaded values; in every other case it uses the current key.
            if (item.HasLoadValues() && item.HasPrimaryKeyChanged())
                conn.Execute(DeleteStatementLoad, item, trans);
            else
                conn.Execute(DeleteStatement, item, trans);
            
        }

        public static void DeletePositionen(IDbConnection conn, IDbTransaction trans, List<MdeBelegartenFreigabeEinstellungenPositionenItem> items)
        {
            // A null list does nothing. Each item picks its own delete statement as in the
            // single-item overload.
            if (items == null)
                return;
            items.ForEach(p => DeletePositionen(conn, trans, p));
        }

        private static string SelectPositionenStatement(string clause1)
        {
            string sql = SqlBuilder.GetSqlSelectString(new MdeBelegartenFreigabeEinstellungenPositionenItem(), Table, clause1);
            // The ORDER BY is appended after the WHERE clause that SqlBuilder produces.
            sql += " ORDER BY " + OrderPlatzhalter;
            return sql;
        }

        private static string UpsertPositionenStatement(string clause1)
        {
            return SqlBuilder.GetSqlUpsertString(new MdeBelegartenFreigabeEinstellungenPositionenItem(),
                Table, clause1, null, "Timestamp");
        }
    }
}
