/*
 * Loads dictionary entries with their translations, optionally limited to one language. Get reads
 * the entries, runs GetLanguageItems once per entry to fill LanguageItems, and then drops entries
 * that have no translations.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class DictionaryData
    {
        public static IEnumerable<DictionaryItem> Get(IDbConnection conn, IDbTransaction trans, string sprache)
        {
            string stmt = "select * from abaDictionary";
            // A null, empty or whitespace language means no filter, both here and in
            // GetLanguageItems.
            if (!string.IsNullOrWhiteSpace(sprache))
                stmt += " where exists (select 1 from abaDictionaryLanguages where abaDictionaryLanguages.AusdruckID = abaDictionary.ID and abaDictionaryLanguages.Sprache = @sprache)";
            var items = conn.Query<DictionaryItem>(stmt, new { sprache }, trans);
            foreach (var item in items)
                item.LanguageItems.AddRange(GetLanguageItems(conn, trans, item.ID, sprache));

            // Entries without any translation are dropped even when no language was given.
            var itemsDr = items.Where(a => a.LanguageItems.Any());
            return itemsDr;
        }

        private static IEnumerable<DictionaryLanguageItem> GetLanguageItems(IDbConnection conn, IDbTransaction trans, int id, string sprache)
        {
            var stmt = "select * from abaDictionaryLanguages where AusdruckID = @id " + (!string.IsNullOrWhiteSpace(sprache) ? " and Sprache = @sprache" : "");
            var items = conn.Query<DictionaryLanguageItem>(stmt, new { id, sprache }, trans);
            return items;
        }
    }
}
