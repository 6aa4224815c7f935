/*
 * Reads, counts, saves and deletes rows of the abaPpsFaBelegePositionenAnalysenMerkmale table,
 * which tie an analysis characteristic (MerkmalID) to a PPS-FA document position identified by
 * Mandant, BelID and BelPosID. The read methods map rows with Dapper and then put a clone of the
 * master characteristic from AnalysenMerkmaleData.Get into each row's AnalysenMerkmal property.
 * Save chooses between insert and update from ID alone and writes the new identity back into the
 * item, so saving the same object again updates it. Every call runs through man.MainDevice, so it
 * uses that device's connection and any transaction open on it.
 */
#nullable enable

using System.Collections.Generic;
using System.Linq;

using Dapper;
using belnetor.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using PpsFaBelegePositionenAnalysenMerkmaleItem = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.PpsFaBelegePositionenAnalysenMerkmaleItem;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using AnalysenMerkmaleItem = belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem;
using ChargenAnalysenMerkmaleItem = belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
    /// <summary>
    /// Datenzugriff für PPS-FA-Belege-Positionen-Analysenmerkmale.
    /// </summary>
    public static class PpsFaBelegePositionenAnalysenMerkmaleData
    {
        /// <summary>
        /// Used by Save and the Delete overloads; Get, GetByFaPos and the count query spell the
        /// name out in their SQL text, so a rename must change both places.
        /// </summary>
        private const string Table = "abaPpsFaBelegePositionenAnalysenMerkmale";

        /// <summary>
        /// Comma-separated property names left out of the generated INSERT and UPDATE statements:
        /// the base master-data ignore list plus four article-level flags, taken through nameof so
        /// a renamed property keeps this list in step.
        /// </summary>
        private static readonly string SqlIgnoreProperties = string.Join(
           ",",
           AnalysenMerkmaleBaseItem.IgnorePropertiesStammdaten,           
           nameof(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem.Vererbbar),
           nameof(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem.MDE),
           nameof(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem.MitBelegdruck),
           nameof(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem.ArtMerkmal));

        /// <summary>
        /// Save joins this list with SqlIgnoreProperties and passes the result to SqlBuilder as
        /// readOnlyProperties.
        /// </summary>
        private static readonly string SqlReadOnlyProperties = AnalysenMerkmaleBaseItem.SqlReadOnlyProperties;

        /// <summary>
        /// Analysenmerkmal eines PPS-FA-Beleg-Position holen.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="id"></param>
        /// <returns></returns>
        public static PpsFaBelegePositionenAnalysenMerkmaleItem Get(Mandant man, int id)
        {
            // The readuncommitted hint takes no shared locks, so the row can show changes another
            // transaction has not committed yet; the filter is ID alone, without Mandant.
            string sql = "SELECT * FROM abaPpsFaBelegePositionenAnalysenMerkmale with (readuncommitted) WHERE ID = @id ";

            var item = man.MainDevice.QueryFirstOrDefault<PpsFaBelegePositionenAnalysenMerkmaleItem>(
                sql,
                new { id });

            // QueryFirstOrDefault yields null when no row matches, and null is returned before the
            // master lookup, which needs item.MerkmalID.
            if (item is null)
                return item;

            // If no master characteristic is found, AnalysenMerkmal stays as it was after mapping.
            var merkmal = AnalysenMerkmaleData.Get(man, item.MerkmalID);
            if (merkmal != null)
                item.AnalysenMerkmal = (AnalysenMerkmaleItem)merkmal.Clone();

            return item;
        }

        /// <summary>
        /// Analysenmerkmale eines PPS-FA-Beleg-Position holen.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belId"></param>
        /// <param name="belPosId"></param>
        /// <returns></returns>
        public static List<PpsFaBelegePositionenAnalysenMerkmaleItem> GetByFaPos(Mandant man, int belId, int belPosId)
        {
            string sql = "SELECT * FROM abaPpsFaBelegePositionenAnalysenMerkmale with (readuncommitted) WHERE Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID";

            var items = man.MainDevice.Query<PpsFaBelegePositionenAnalysenMerkmaleItem>(sql, new { Mandant = man.Id, BelID = belId, BelPosID = belPosId }).ToList();

            if (items.Count > 0)
            {
                // Cache of master characteristics for this call only, so rows that share a
                // MerkmalID cost one lookup: for rows with MerkmalIDs 5, 7, 5 only two
                // AnalysenMerkmaleData.Get calls run. A lookup that returns null is not cached, so
                // a missing ID is queried again for every row that uses it.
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

                        // Each row gets the result of its own Clone call, not the cached instance,
                        // cast to the AnalysenMerkmaleItem alias from the other namespace.
                        if (merkmal != null)
                            item.AnalysenMerkmal =(AnalysenMerkmaleItem) merkmal.Clone();
                    }
                }
            }
            // When nothing matches, the result is an empty list, not null.
            return items;
        }

        /// <summary>
        /// Prüft, ob zu einer PPS-FA-Beleg-Position Analysenmerkmale vorhanden sind.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belId"></param>
        /// <param name="belPosId"></param>
        /// <returns></returns>
        public static bool FaBelegePositionMitAnalysenMerkmalen(Mandant man, int belId, int belPosId)
        {
            string sql = "SELECT COUNT(*) AS Anzahl FROM abaPpsFaBelegePositionenAnalysenMerkmale with (readuncommitted) WHERE Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID";

            // A count of zero gives false; one or more gives true.
            int anz = man.MainDevice.ExecuteScalar<int>(sql, new { Mandant = man.Id, BelID = belId, BelPosID = belPosId });
            return anz > 0;
        }

        /// <summary>
        /// Speichert das in item enthaltene Analysenmerkmal. 
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        public static void Save(Mandant man, PpsFaBelegePositionenAnalysenMerkmaleItem item)
        {
            string sqlReadProp = string.Join(",", SqlReadOnlyProperties, SqlIgnoreProperties);

            // ID 0 marks an item that has not been stored yet. Any other value is treated as an
            // existing row, and if no row has that ID the UPDATE changes nothing.
            if (item.ID == 0)
            {
                // SCOPE_IDENTITY runs in the same batch, so it returns the identity created by
                // this INSERT and not one from another scope; ExecuteScalar converts it to int for
                // item.ID.
                string sql = SqlBuilder.GetSqlInsertString<PpsFaBelegePositionenAnalysenMerkmaleItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, readOnlyProperties: sqlReadProp, storeIdentityID: true)
                    + $"; SELECT SCOPE_IDENTITY();";
                item.ID = man.MainDevice.ExecuteScalar<int>(sql, item);
            }
            else
            {
                // @ID in the WHERE clause is bound from item.ID, because item itself is the
                // parameter object.
                string sql = SqlBuilder.GetSqlUpdateString<PpsFaBelegePositionenAnalysenMerkmaleItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, "ID = @ID", readOnlyProperties: sqlReadProp, updateByNames: true);
                man.MainDevice.Execute(sql, item);
            }
        }

        /// <summary>
        /// Löscht das in item enthaltene Analysenmerkmal.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        public static void Delete(Mandant man, PpsFaBelegePositionenAnalysenMerkmaleItem item)
        {
            // Only item.ID is used; a null item throws here.
            Delete(man, item.ID);
        }

        public static void Delete(Mandant man, int id)
        {
            // Deletes by ID alone, with no Mandant filter; an unknown ID deletes nothing.
            string sql = $"DELETE FROM {Table} WHERE ID = @ID";
            man.MainDevice.Execute(sql, new { ID = id });
        }

        public static void Delete(Mandant man, int belId, int belPosId, int merkmalId)
        {
            // Removes every row that matches all four keys, so duplicate entries of one
            // characteristic on the position go together.
            string sql = $"DELETE FROM {Table} WHERE Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID AND MerkmalID = @MerkmalID";
            man.MainDevice.Execute(sql, new { Mandant = man.Id, BelID = belId, BelPosID = belPosId, MerkmalID = merkmalId });
        }
    }
}
