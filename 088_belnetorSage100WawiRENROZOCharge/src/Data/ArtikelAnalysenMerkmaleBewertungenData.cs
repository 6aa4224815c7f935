/*
 * Reads, saves and deletes rows of the abaArtikelAnalysenMerkmaleBew table, and every statement
 * here filters on the Mandant's Id. The list and single-row reads attach to each row a copy of its
 * AnalysenMerkmaleItem, fetched through AnalysenMerkmaleData.Get, and then call FillValues on the
 * row. SaveList brings the stored rows for one article, variant and MerkmalID in line with a given
 * list. It loads the current IDs with the Get overload that filters by MerkmalID, deletes those
 * not in the list, then passes every list item to Save. Save first assigns an ID to any item whose
 * ID is zero or negative.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
	public static class ArtikelAnalysenMerkmaleBewertungenData
    {
        /// <summary>
        /// Table name handed to the ID generator and to SqlBuilder in Save; the SQL strings in this
        /// class spell the same name out literally, so a rename must change both.
        /// </summary>
        private const string Table = "abaArtikelAnalysenMerkmaleBew";

        /// <summary>
        /// Passed to SqlBuilder as the read-only property list; here it holds only Timestamp.
        /// </summary>
        private static readonly string ReadOnlyProperties =
            "Timestamp";

        public static IList<ArtikelAnalysenMerkmaleBewertungItem> Get(
            Mandant man,
            string artikelnummer, int auspraegungId, int merkmalId)
        {
            // The readuncommitted table hint reads without waiting on locks, so rows from
            // uncommitted transactions can appear in the result.
            var sqlQuery =
                "SELECT * FROM abaArtikelAnalysenMerkmaleBew with (readuncommitted) WHERE Mandant = @Mandant " +
                "AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID";

            var sqlParams = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                MerkmalID = merkmalId
            };

            var list = man.MainDevice.Query<ArtikelAnalysenMerkmaleBewertungItem>(sqlQuery, sqlParams).ToList();

            // Per-call cache of looked-up AnalysenMerkmaleItem objects matched by MerkmalID, so a
            // found MerkmalID is fetched once per call; in this overload every row shares the same
            // MerkmalID, so at most one lookup is cached.
            IList<AnalysenMerkmaleItem> cache = null;

            if (list.Count > 0)
            {
                cache = new List<AnalysenMerkmaleItem>();

                foreach (var item in list)
                {
                    // Skips null rows so the cache lookup and FillValues below never see them.
                    if (item == null)
                        continue;

                    var cacheModel = cache.FirstOrDefault(p => p.MerkmalID == item.MerkmalID);

                    if (cacheModel == null)
                    {
                        // Only a found model is cached; when AnalysenMerkmaleData.Get returns
                        // null, a later row with the same MerkmalID repeats the lookup.
                        cacheModel = AnalysenMerkmaleData.Get(man, item.MerkmalID);

                        if (cacheModel != null)
                        {
                            cache.Add(cacheModel);
                        }
                    }

                    // Each row gets a Clone of the cached model rather than the cached instance
                    // itself; with no model found, AnalysenMerkmal stays as loaded.
                    if (cacheModel != null)
                        item.AnalysenMerkmal = (AnalysenMerkmaleItem)cacheModel.Clone();

                    // FillValues runs for every non-null row, whether or not a model was attached.
                    item.FillValues();
                }
            }

            return list;
        }

        public static IList<ArtikelAnalysenMerkmaleBewertungItem> Get(
            Mandant man,
            string artikelnummer, int auspraegungId)
        {
            var sqlQuery =
                "SELECT * FROM abaArtikelAnalysenMerkmaleBew with (readuncommitted) WHERE Mandant = @Mandant " +
                "AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";

            var sqlParams = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId
            };

            var list = man.MainDevice.Query<ArtikelAnalysenMerkmaleBewertungItem>(sqlQuery, sqlParams).ToList();

            // Same caching as the other list overload, but rows here can carry different
            // MerkmalIDs: rows with MerkmalID 5, 5 and 7 cause two lookups, and both rows with 5
            // get separate clones of one cached model.
            IList<AnalysenMerkmaleItem> cache = null;

            if (list.Count > 0)
            {
                cache = new List<AnalysenMerkmaleItem>();

                foreach (var item in list)
                {
                    if (item == null)
                        continue;

                    var cacheModel = cache.FirstOrDefault(p => p.MerkmalID == item.MerkmalID);

                    if (cacheModel == null)
                    {
                        cacheModel = AnalysenMerkmaleData.Get(man, item.MerkmalID);

                        if (cacheModel != null)
                        {
                            cache.Add(cacheModel);
                        }
                    }

                    if (cacheModel != null)
                        item.AnalysenMerkmal = (AnalysenMerkmaleItem)cacheModel.Clone();

                    item.FillValues();
                }
            }

            return list;
        }

        public static ArtikelAnalysenMerkmaleBewertungItem Get(
            Mandant man, int id)
        {
            var sqlQuery =
                "SELECT * FROM abaArtikelAnalysenMerkmaleBew with (readuncommitted) WHERE Mandant = @Mandant " +
                "AND ID = @ID";

            var sqlParams = new
            {
                Mandant = man.Id,
                ID = id
            };

            // No matching row gives null; otherwise the model is fetched directly, without a
            // cache, since only one row is handled.
            var item = man.MainDevice.QueryFirstOrDefault<ArtikelAnalysenMerkmaleBewertungItem>(sqlQuery, sqlParams);

            if (item == null)
                return null;

            var cacheModel = AnalysenMerkmaleData.Get(man, item.MerkmalID);

            if (cacheModel != null)
                item.AnalysenMerkmal = (AnalysenMerkmaleItem)cacheModel.Clone();

            item.FillValues();

            return item;
        }

        public static void Save(
            Mandant man,
            ArtikelAnalysenMerkmaleBewertungItem item)
        {
            // An ID of zero or below marks a new item; it gets a number from
            // ChargeDataFunctions.GetChargenTan on the device's current connection and transaction
            // before the save statement runs.
            if (item.ID <= 0)
            {
                item.ID = ChargeDataFunctions.GetChargenTan(
                    man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, man.Id);
            }

            var where = "Mandant = @Mandant AND ID = @ID";

            // The statement is built for the item type and keyed by Mandant and ID through the
            // where clause; Execute then receives the item itself as its parameter object.
            var sql = SqlBuilder.GetSqlSaveString<ArtikelAnalysenMerkmaleBewertungItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, where, null, ReadOnlyProperties);

            man.MainDevice.Execute(sql, item);
        }

        public static void SaveList(
            Mandant man, ArtikelAnalysenMerkmaleItem merkmaleItem,
            IList<ArtikelAnalysenMerkmaleBewertungItem> items)
        {
            // IDs the caller keeps; zero IDs belong to new rows and are left out, since they
            // cannot match stored rows.
            var itemList = items.Where(p => p.ID != 0).Select(p => p.ID).Distinct().ToList();

            // Current stored IDs for merkmaleItem's article, variant and MerkmalID; this goes
            // through the full Get, so it also fetches models and calls FillValues.
            var idListDb =
                Get(man, merkmaleItem.Artikelnummer, merkmaleItem.AuspraegungID, merkmaleItem.MerkmalID)
                .Select(p => p.ID).ToList();

            // Afterwards idListDb holds only stored IDs missing from items. Example: stored 1, 2,
            // 3 and items with IDs 2 and 0 leave 1 and 3 to delete.
            itemList.ForEach(id =>
            {
                if (idListDb.Contains(id)) idListDb.Remove(id);
            });

            idListDb.ForEach(i => Delete(man, i));
            // Every item is saved after the deletes, including those with ID 0, which Save
            // numbers; each is saved with its own key fields, not those of merkmaleItem.
            items.ToList().ForEach(item => Save(man, item));
        }

        public static void Delete(
            Mandant man,
            ArtikelAnalysenMerkmaleBewertungItem item)
        {
            // Deletes by the item's ID alone; its other fields play no part.
            Delete(man, item.ID);
        }

        public static void Delete(Mandant man,
            string artikelnummer, int auspraegungId, int? merkmalId)
        {
            // With merkmalId null the MerkmalID clause is not appended, so all rows for the
            // article and variant are deleted, and the null MerkmalID parameter goes unused.
            var sqlQuery =
                "DELETE FROM abaArtikelAnalysenMerkmaleBew WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";

            if (merkmalId.HasValue)
                sqlQuery += " AND MerkmalID = @MerkmalID";

            var sqlParams = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                MerkmalID = merkmalId
            };

            man.MainDevice.Execute(sqlQuery, sqlParams);
        }

        public static void Delete(Mandant man,
            int id)
        {
            var sqlQuery =
                "DELETE FROM abaArtikelAnalysenMerkmaleBew WHERE Mandant = @Mandant AND ID = @ID";

            var sqlParams = new
            {
                Mandant = man.Id,
                ID = id
            };

            man.MainDevice.Execute(sqlQuery, sqlParams);
        }
    }
}
