/*
 * Reads and writes the item rows of a condition in abaKonditionArtikel. Save runs one upsert per
 * row, and the match treats NULL key columns as equal. GetArtikelList loads the rows for one or
 * several condition ids and sorts them in memory, most specific group values first.
 */
using belnetor.Sage100.Wawi.Konditionen.Entities;
using System.Linq;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Konditionen.Data
{
    public static class KonditionenArtikelData
    {
        /// <summary>
        /// The key treats NULL in Artikelgruppe, Artikelnummer and AuspraegungID as equal to NULL,
        /// so rows with empty key columns are matched too. Hauptartikelgruppe and Vaterartikelgruppe are outside the
        /// key.
        /// </summary>
        private static readonly string UpsertStatement = SqlBuilder.GetSqlUpsertString(new KonditionArtikelItem(), "abaKonditionArtikel", "Mandant = @Mandant and KonditionID = @KonditionID and (Artikelgruppe = @Artikelgruppe or (Artikelgruppe is null and @Artikelgruppe is null)) and (Artikelnummer = @Artikelnummer or (Artikelnummer is null and @Artikelnummer is null)) and (AuspraegungID = @AuspraegungID or (AuspraegungID is null and @AuspraegungID is null))");

        private const string _clause = "Mandant = @Mandant and KonditionID = @KonditionID and Artikelgruppe = @Artikelgruppe and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID";

        public static void Save(Mandant man, KonditionArtikelItem item)
        {
            // The item's properties are bound as parameters by name, so KonditionID must already
            // be set; KonditionenData.Save assigns it before calling here.
            man.MainDevice.Execute(UpsertStatement, item);
        }

        internal static List<KonditionArtikelItem> GetArtikelList(Mandant man, int konditonId)
        {
            // Wraps the single id in an array so both overloads share one query.
            return GetArtikelList(man, new int[] { konditonId });
        }

        internal static List<KonditionArtikelItem> GetArtikelList(Mandant man, int[] konditonIds)
        {
            const string sqlSelect = @"select * from abaKonditionArtikel where Mandant = @manId and KonditionID in @kondIds";
            // Sorting runs in memory after the query. With the default string comparer null sorts
            // lowest, so descending order puts rows with a null Hauptartikelgruppe (and so on down
            // the keys) after rows that have a value.
            return man.MainDevice.Query<KonditionArtikelItem>(sqlSelect, new { manId = man.Id, kondIds = konditonIds }).OrderByDescending(a => a.Hauptartikelgruppe).ThenByDescending(a => a.Vaterartikelgruppe).ThenByDescending(a => a.Artikelgruppe).ThenByDescending(a => a.Artikelnummer).ToList();
        }
    }
}
