/*
 * Reads and maintains the modes of the KontoArtikelModus table per Mandant and splits them into
 * two disjoint sets. A mode is komplementaer when its row has ErfassungZulaessig 0 and a nonzero
 * ModusZulaessig, or when such a row names it in ModusZulaessig. A mode is allgemein when its
 * ModusZulaessig is empty or 0 and no such row names it. IstModusAllgemein and
 * IstModusKomplementaer load their whole set on each call and test membership in memory.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class KontoArtikelModusData
    {
        #region Constants

        private const string Table = "abaKontoArtikelModus";
        private const string ReadonlyProperties = "Timestamp";
        private const string ItemClause = "Mandant = @Mandant AND Modus = @Modus";
        private const string ItemListClause = "Mandant = @Mandant";
        /// <summary>
        /// Example: with Modus 5 (ErfassungZulaessig 0, ModusZulaessig 7), Modus 7 (ModusZulaessig
        /// 0) and Modus 9 (ModusZulaessig 0), only 9 is allgemein, while 5 and 7 are komplementaer.
        /// </summary>
        private const string ListClauseAllgemein = "Mandant = @Mandant AND ISNULL(ModusZulaessig, 0) = 0 AND NOT (MODUS IN (SELECT t2.ModusZulaessig FROM abaKontoArtikelModus t2 WHERE t2.Mandant = abaKontoArtikelModus.Mandant AND t2.ErfassungZulaessig = 0 AND ISNULL(t2.ModusZulaessig, 0) != 0))";
        private const string ListClauseKomplementaer = "Mandant = @Mandant AND ((ErfassungZulaessig = 0 AND ISNULL(ModusZulaessig, 0) != 0) OR MODUS IN (SELECT t2.ModusZulaessig FROM abaKontoArtikelModus t2 WHERE t2.Mandant = abaKontoArtikelModus.Mandant AND t2.ErfassungZulaessig = 0 AND ISNULL(t2.ModusZulaessig, 0) != 0))";

        private static readonly string SelectItemStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelModusItem(), Table, ItemClause);
        private static readonly string SelectListStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelModusItem(), Table, ItemListClause);
        private static readonly string SelectListAllgemeinStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelModusItem(), Table, ListClauseAllgemein);
        private static readonly string SelectListKomplementaerStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelModusItem(), Table, ListClauseKomplementaer);
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new KontoArtikelModusItem(), Table, null, ReadonlyProperties);
        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new KontoArtikelModusItem(), Table, ItemClause, ReadonlyProperties);
        private static readonly string UpsertStatement = UpdateStatement + "; IF (@@ROWCOUNT = 0) BEGIN " + InsertStatement + " END";

        #endregion

        #region Item & ItemList

        public static KontoArtikelModusItem GetItem(Mandant man, short modus)
        {
            return man.MainDevice.QueryFirstOrDefault<KontoArtikelModusItem>(SelectItemStatement, new { Mandant = man.Id, Modus = modus });
        }

        public static IEnumerable<KontoArtikelModusItem> GetList(Mandant man)
        {
            return man.MainDevice.Query<KontoArtikelModusItem>(SelectListStatement, new { Mandant = man.Id });
        }

        public static IEnumerable<KontoArtikelModusItem> GetListAllgemein(Mandant man)
        {
            return man.MainDevice.Query<KontoArtikelModusItem>(SelectListAllgemeinStatement, new { Mandant = man.Id });
        }

        public static IEnumerable<KontoArtikelModusItem> GetListKomplementaer(Mandant man)
        {
            return man.MainDevice.Query<KontoArtikelModusItem>(SelectListKomplementaerStatement, new { Mandant = man.Id });
        }

        public static bool IstModusAllgemein(Mandant man, short modus)
        {
            return GetListAllgemein(man).Select(p => p.Modus).Contains(modus);
        }

        public static bool IstModusKomplementaer(Mandant man, short modus)
        {
            return GetListKomplementaer(man).Select(p => p.Modus).Contains(modus);
        }

        #endregion

        #region Manipulation

        /// <summary>
        /// A Mandant of 0 is replaced by the current Mandant's id before writing, because the
        /// update's key and the inserted row both take Mandant from the item.
        /// </summary>
        public static void Upsert(Mandant man, KontoArtikelModusItem item)
        {
            if (item.Mandant == 0) item.Mandant = man.Id;
            man.MainDevice.Execute(UpsertStatement, item);
        }

        #endregion
    }
}
