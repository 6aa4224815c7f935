/*
 * Reads, saves and deletes rows of the abaPpsRessourcenPosAnalysenMerkmale table, which tie an
 * analysis characteristic (MerkmalID) to a PPS resource position identified by Mandant and
 * BelPosID alone. Get and GetByRessPos map rows with Dapper and attach a clone of the master
 * characteristic from AnalysenMerkmaleData.Get to each row's AnalysenMerkmal. Save inserts when ID
 * is 0 and otherwise updates, writing the generated identity back into the item. Every statement
 * runs on man.MainDevice and therefore joins any transaction open on it.
 */
#nullable enable

using System.Collections.Generic;
using System.Linq;

using belnetor.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using PpsRessourcenPosAnalysenMerkmaleItem = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.PpsRessourcenPosAnalysenMerkmaleItem;
using belnetor.Shared.Data;

using Renlarex.OfficeLine.Engine;
using AnalysenMerkmaleItem = belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem;
using ChargenAnalysenMerkmaleItem = belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
    /// <summary>
    /// Datenzugriff für PPS-Ressourcen-Position-Analysenmerkmale.
    /// </summary>
    public static class PpsRessourcenPosAnalysenMerkmaleData
    {
        /// <summary>
        /// Used by Save and the Delete overloads; the SELECT statements spell the table name out
        /// themselves, so a rename must change both places.
        /// </summary>
        private const string Table = "abaPpsRessourcenPosAnalysenMerkmale";

        /// <summary>
        /// Properties excluded from generated SQL: the base master-data ignore list plus four flags
        /// of the article characteristic, named through nameof so a rename updates this list.
        /// </summary>
        private static readonly string SqlIgnoreProperties = string.Join(
          ",",
          AnalysenMerkmaleBaseItem.IgnorePropertiesStammdaten,
          nameof(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem.Vererbbar),
          nameof(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem.MDE),
          nameof(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem.MitBelegdruck),
          nameof(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem.ArtMerkmal));

        /// <summary>
        /// Save combines this with SqlIgnoreProperties into a single comma-separated list.
        /// </summary>
        private static readonly string SqlReadOnlyProperties = AnalysenMerkmaleBaseItem.SqlReadOnlyProperties;

        /// <summary>
        /// Analysenmerkmal einer PPS-Ressource holen.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="id"></param>
        /// <returns></returns>
        public static PpsRessourcenPosAnalysenMerkmaleItem Get(Mandant man, int id)
        {
            // Filters on ID only, without Mandant, and with readuncommitted, so rows that are not
            // committed yet can be returned.
            string sql = "SELECT * FROM abaPpsRessourcenPosAnalysenMerkmale with (readuncommitted) WHERE ID = @id ";

            var item = man.MainDevice.QueryFirstOrDefault<PpsRessourcenPosAnalysenMerkmaleItem>(sql, new { id });

            // No matching row gives null, which is returned before item.MerkmalID is read.
            if (item is null)
                return item;

            // A characteristic that is not found leaves AnalysenMerkmal as it was after mapping.
            var merkmal = AnalysenMerkmaleData.Get(man, item.MerkmalID);
            if (merkmal != null)
                item.AnalysenMerkmal = (AnalysenMerkmaleItem)merkmal.Clone();

            return item;
        }

        /// <summary>
        /// Liste aller Analysenmerkmale eines PPS-Ressourcenbeleges anhand BelPosId
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belPosId"></param>
        /// <returns></returns>
        public static List<PpsRessourcenPosAnalysenMerkmaleItem> GetByRessPos(Mandant man, int belPosId)
        {
            // Unlike the FA variant, a position is keyed by Mandant and BelPosID only, with no
            // document ID.
            string sql = "SELECT * FROM abaPpsRessourcenPosAnalysenMerkmale with (readuncommitted) WHERE Mandant = @Mandant AND BelPosID = @BelPosID";

            var items = man.MainDevice.Query<PpsRessourcenPosAnalysenMerkmaleItem>(sql, new { Mandant = man.Id, BelPosID = belPosId }).ToList();

            if (items.Count > 0)
            {
                // Master characteristics already loaded in this call; rows with MerkmalIDs 3, 3, 3
                // need only one AnalysenMerkmaleData.Get call. A lookup that returns null is not
                // stored, so a missing ID is looked up again for each row.
                var merkmale = new List<ChargenAnalysenMerkmaleItem>();
                foreach (var item in items)
                {
                    if (item != null)
                    {
                        var merkmal = merkmale.FirstOrDefault(p => p.MerkmalID == item.MerkmalID);
                        if (merkmal is null)
                        {
                            merkmal = AnalysenMerkmaleData.Get(man, item.MerkmalID);
                            if (merkmal != null)
                            {
                                merkmale.Add(merkmal);
                            }
                        }

                        // Every row receives its own Clone result instead of the shared cached
                        // object.
                        if (merkmal != null) item.AnalysenMerkmal = (AnalysenMerkmaleItem) merkmal.Clone();
                    }
                }
            }
            // Returns an empty list when the position has no characteristics.
            return items;
        }

        /// <summary>
        /// Speichert das in item enthaltene Analysenmerkmal. 
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        public static void Save(Mandant man, PpsRessourcenPosAnalysenMerkmaleItem item)
        {
            // The joined list is passed to SqlBuilder as readOnlyProperties for both INSERT and
            // UPDATE.
            string sqlReadProp = string.Join(",", SqlReadOnlyProperties, SqlIgnoreProperties);

            // ID 0 means not stored yet; a nonzero ID with no matching row makes the UPDATE change
            // nothing.
            if (item.ID == 0)
            {
                // SCOPE_IDENTITY in the same batch returns the identity this INSERT created, which
                // ExecuteScalar converts to int and stores in item.ID, so the next Save updates
                // the row.
                string sql = SqlBuilder.GetSqlInsertString<PpsRessourcenPosAnalysenMerkmaleItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, readOnlyProperties: sqlReadProp, storeIdentityID: true)
                    + $"; SELECT SCOPE_IDENTITY();";
                item.ID = man.MainDevice.ExecuteScalar<int>(sql, item);
            }
            else
            {
                // @ID comes from item.ID, because item is also the parameter object.
                string sql = SqlBuilder.GetSqlUpdateString<PpsRessourcenPosAnalysenMerkmaleItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, "ID = @ID", readOnlyProperties: sqlReadProp, updateByNames: true);
                man.MainDevice.Execute(sql, item);
            }
        }

        /// <summary>
        /// Löschen des betreffenden Datensatzes.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        public static void Delete(Mandant man, PpsRessourcenPosAnalysenMerkmaleItem item)
        {
            // Only item.ID is read; passing null throws.
            Delete(man, item.ID);
        }

        /// <summary>
        /// Löschen des betreffenden Datensatzes.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="id"></param>
        public static void Delete(Mandant man, int id)
        {
            // Deletes by ID without a Mandant filter; an unknown ID deletes nothing.
            string sql = $"DELETE FROM {Table} WHERE ID = @ID";
            man.MainDevice.Execute(sql, new { ID = id });
        }

        /// <summary>
        /// Löschen des betreffenden Datensatzes.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belPosId"></param>
        /// <param name="merkmalId"></param>
        public static void Delete(Mandant man, int belPosId, int merkmalId)
        {
            // Deletes every row of this characteristic on the position within the caller's
            // Mandant, including duplicates.
            string sql = $"DELETE FROM {Table} WHERE Mandant = @Mandant AND BelPosID = @BelPosID AND MerkmalID = @MerkmalID";
            man.MainDevice.Execute(sql, new { Mandant = man.Id, BelPosID = belPosId, MerkmalID = merkmalId });
        }
    }
}
