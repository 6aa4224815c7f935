/*
 * Loads every dictionary entry, queries its language rows one entry at a time, and returns only
 * the entries that received at least one language row.
 */
using System.Data;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data;

public static class DictionaryData{
    public static IEnumerable<DictionaryItem> Get(IDbConnection conn, IDbTransaction trans, string sprache){
        var sql = "select * from abaDictionary with (readuncommitted)";
        var dictionaryItems = conn.Query<DictionaryItem>(sql, transaction: trans);
        foreach(var item in dictionaryItems)
	        item.LanguageItems.AddRange(GetLanguageItems(conn, trans, item.ID, sprache));

        return dictionaryItems.Where(a => a.LanguageItems.Any());
    }

    private static IEnumerable<DictionaryLanguageItem> GetLanguageItems(IDbConnection conn, IDbTransaction trans, int id, string sprache){
        // A null or whitespace sprache leaves out the language filter, so all languages load. When
        // a language is given, Get drops entries that have no row for it.
        var sql = "select * from abaDictionaryLanguages where AusdruckID = @id " + (!string.IsNullOrWhiteSpace(sprache) ? " and Sprache = @sprache" : "");
        return conn.Query<DictionaryLanguageItem>(sql, new {id, sprache},trans);
    }
}
