/*
 * Reads a dictionary from a template table pair and merges entries into abaDictionary and
 * abaDictionaryLanguages through Dapper on the caller's connection and transaction. Get
 * inner-joins {vorlage} with {vorlage}Languages, so an expression without any translation row is
 * not returned. Save works entry by entry: it finds or creates the expression by its text, then
 * inserts the language's translation or replaces it only when overwrite is set. Committing or
 * rolling back is left to the owner of the transaction.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Sage100.Integration.Data
{
    /// <summary>
    /// Wörterbuch (abaDictionary/abaDictionaryLanguages) aus einer Vorlage ({Vorlage}/{Vorlage}Languages) lesen und speichern.
    /// </summary>
    public static class DictionaryData
    {
        /// <summary>
        /// One expression-language pair; Save does not use ID and matches expressions by their
        /// Ausdruck text.
        /// </summary>
        public class DictionaryEntry
        {
            public int ID { get; set; }
            public string Ausdruck { get; set; }
            public string Sprache { get; set; }
            public string Uebersetzung { get; set; }
        }

        /// <summary>
        /// Liest die Ausdrücke der Vorlagetabelle mit ihren Übersetzungen; ohne Sprache alle Sprachen.
        /// </summary>
        public static List<DictionaryEntry> Get(IDbConnection conn, IDbTransaction trans, string sprache, string vorlage)
        {
            // The template name goes into both table names as given, e.g. "Vorlage1" reads
            // Vorlage1 and Vorlage1Languages.
            var sql = $"select d.ID, d.Ausdruck, l.Sprache, l.Uebersetzung from {vorlage} d inner join {vorlage}Languages l on l.AusdruckID = d.ID";
            // Without a language every translation row of every expression is returned.
            if (!string.IsNullOrWhiteSpace(sprache)) sql += " where l.Sprache = @sprache";
            return conn.Query<DictionaryEntry>(sql, new { sprache }, trans).ToList();
        }

        /// <summary>
        /// Übernimmt die Einträge in das Wörterbuch: fehlende Ausdrücke werden angelegt (nächste ID), fehlende
        /// Übersetzungen eingefügt; vorhandene Übersetzungen werden nur mit overwrite ersetzt.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, List<DictionaryEntry> entries, bool overwrite)
        {
            foreach (var entry in entries)
            {
                // Entries with the same expression text share one abaDictionary row.
                var id = conn.ExecuteScalar<int?>("select ID from abaDictionary where Ausdruck = @Ausdruck", new { entry.Ausdruck }, trans);
                if (id == null)
                {
                    // The new ID is the highest ID plus one, e.g. 42 after 41, and 1 for an empty
                    // table.
                    id = conn.ExecuteScalar<int>("select isnull(max(ID), 0) + 1 from abaDictionary", null, trans);
                    conn.Execute("insert into abaDictionary (ID, Ausdruck) values (@ID, @Ausdruck)", new { ID = id, entry.Ausdruck }, trans);
                }
                // Existence is checked per expression and language, so with overwrite false an
                // existing translation keeps its text.
                var exists = conn.ExecuteScalar<int>("select count(*) from abaDictionaryLanguages where AusdruckID = @ID and Sprache = @Sprache", new { ID = id, entry.Sprache }, trans) > 0;
                if (!exists)
                    conn.Execute("insert into abaDictionaryLanguages (AusdruckID, Sprache, Uebersetzung) values (@ID, @Sprache, @Uebersetzung)", new { ID = id, entry.Sprache, entry.Uebersetzung }, trans);
                else if (overwrite)
                    conn.Execute("update abaDictionaryLanguages set Uebersetzung = @Uebersetzung where AusdruckID = @ID and Sprache = @Sprache", new { ID = id, entry.Sprache, entry.Uebersetzung }, trans);
            }
        }
    }
}
