/*
 * Loads, saves and deletes the Zusatzkosten rows of a Beleg together with their split rows, using
 * one of four tables chosen by Erfassungsart and save mode. Saving first deletes every stored row
 * of the Beleg, removing split rows before head rows, and then writes each head row with an
 * UPDATE-then-INSERT statement. Those statements are built once, when the class is first used,
 * from a blank BelegeZusatzkostenDataItem. Loading reads the head and split rows, sorts them, and
 * rebuilds ZusatzkostenItem objects; each item's KostenCalculator is initialized before its splits
 * are attached, and the Umlage basis is calculated once all splits are in.
 * ZusatzkostenSplitItemData does the matching work for the split rows.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    public static class ZusatzkostenItemData
    {
        /// <summary>
        /// ClauseBeleg selects every row of one Beleg, and Clause narrows that to a single row by
        /// its ID.
        /// </summary>
        private const string ClauseBeleg = "Mandant=@Mandant AND BelID=@BelID";
        private const string Clause = "Mandant=@Mandant AND BelID=@BelID AND ID=@ID";
        /// <summary>
        /// Passed to SqlBuilder only for the standard tables, so AenderungsNr is written and
        /// matched only in the archive tables.
        /// </summary>
        private const string IgnoreProperties = "AenderungsNr";
        /// <summary>
        /// In the archive clauses, AenderungsNr is part of the key, so each change number of a
        /// Beleg keeps its own set of rows.
        /// </summary>
        static readonly string ClauseBelegArchiv = $"{ClauseBeleg} AND AenderungsNr=@AenderungsNr";
        static readonly string ClauseArchiv = $"{Clause} AND AenderungsNr=@AenderungsNr";

        /// <summary>
        /// Built once from a blank item and keyed by the four table names that GetTableName
        /// returns, so GetUpsertStatement can resolve only those names.
        /// </summary>
        private static readonly Dictionary<string, string> InsertStatements = GetSqlInsertStrings(new BelegeZusatzkostenDataItem());
        private static readonly Dictionary<string, string> UpdateStatements = GetSqlUpdateStrings(new BelegeZusatzkostenDataItem());

        /// <summary>
        /// Only Einkauf is tested; every other Erfassungsart falls through to the VK tables. Every
        /// save mode other than Standard selects an archive table.
        /// </summary>
        public static string GetTableName(Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode)
        {
            // !!! ERFASSUNGSART und NICHT TYP !!!
            if (erfassungsart == Erfassungsart.Einkauf)
                return saveMode == ZkEnum.SaveMode.Standard ? "abaEKBelegeZusatzkosten" : "abaArchivEKBelegeZusatzkosten";

            // Example: Verkauf with SaveMode.Archive gives abaArchivVKBelegeZusatzkosten.
            return saveMode == ZkEnum.SaveMode.Standard ? "abaVKBelegeZusatzkosten" : "abaArchivVKBelegeZusatzkosten";
        }

        /// <summary>
        /// The collection is emptied first, so the result holds only this Beleg's rows. A clone of
        /// the loaded collection is then handed to BasicFunctions.SetBelegZusatzkostenLoad.
        /// </summary>
        public static void LoadZusatzkosten(Mandant man, ZusatzkostenCollection zk, Beleg beleg, bool isTransform)
        {
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));

            if (zk.Any())
                zk.Clear();

            LoadZusatzkosten(man, zk, beleg, null, isTransform);

            BasicFunctions.SetBelegZusatzkostenLoad(zk.Clone(), beleg);
        }
        
        /// <summary>
        /// The collection is not cleared here. Calling this for several positions of one Beleg
        /// accumulates items, and an item already present with the same Id and Kostenart is reused
        /// instead of duplicated.
        /// </summary>
        public static void LoadZusatzkosten(Mandant man, ZusatzkostenCollection zk, BelegPosition pos, bool isTransform)
        {
            if (pos == null) throw new ArgumentNullException(nameof(pos));

            LoadZusatzkosten(man, zk, pos.Parent, pos, isTransform);
        }

        /// <summary>
        /// Uses the Mandant's own Id as the Mandant key.
        /// </summary>
        public static void DeleteZusatzkosten(Mandant man, int belId, int aenderungsNummer, Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode)
        {
            DeleteZusatzkosten(man, man.Id, belId, aenderungsNummer, erfassungsart, saveMode);
        }

        /// <summary>
        /// Works as a replace: every stored row of the Beleg for this save mode is deleted, then
        /// the current collection is written back. An empty collection therefore just clears the
        /// stored rows. Dirty is reset only when all steps succeed; any exception is logged and
        /// rethrown.
        /// </summary>
        public static void SaveZusatzkosten(Mandant man, ZusatzkostenCollection zk, Beleg beleg, ZkEnum.SaveMode saveMode)
        {
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));

            try
            {
                // Item IDs are refreshed before CopyTo reads them, so the written rows carry the
                // current IDs.
                zk.RefreshItemId();

                DeleteZusatzkosten(man, beleg.GetHandleOrHandleNew(), beleg.AenderungsNummer, beleg.Erfassungsart, saveMode);

                IList<BelegeZusatzkostenDataItem> zkDataItemList = new List<BelegeZusatzkostenDataItem>();
                IList<BelegeZusatzkostenSplitDataItem> zkSplitDataItemList = new List<BelegeZusatzkostenSplitDataItem>();

                foreach (ZusatzkostenItem item in zk)
                {
                    var zkDataItem = new BelegeZusatzkostenDataItem();
                    item.CopyTo(man, beleg, zkDataItem);
                    zkDataItemList.Add(zkDataItem);

                    foreach (ZusatzkostenSplitItem splitItem in item.ZusatzkostenSplit)
                    {
                        var zkSplitDataItem = new BelegeZusatzkostenSplitDataItem();
                        splitItem.CopyTo(man, beleg, zkSplitDataItem);
                        zkSplitDataItemList.Add(zkSplitDataItem);
                    }
                }

                // Split rows are written only when at least one head row exists.
                if (zkDataItemList.Any())
                {
                    UpsertAbf(man, zkDataItemList, beleg.Erfassungsart, saveMode);
                    ZusatzkostenSplitItemData.UpsertAbf(man, zkSplitDataItemList, beleg.Erfassungsart, saveMode);
                }

                zk.Dirty = false;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// A null list returns without doing anything, and an empty list executes nothing. Each
        /// item is sent as its own statement, and its properties supply the @ parameters of the
        /// upsert.
        /// </summary>
        public static void UpsertAbf(Mandant man, IList<BelegeZusatzkostenDataItem> zkDataItems, Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode)
        {
            if (zkDataItems == null) return;
            try
            {
                var tableName = GetTableName(erfassungsart, saveMode);
                var upsertStatement = GetUpsertStatement(tableName);
                foreach (var zkDataItem in zkDataItems)
                {
                    object data = zkDataItem;
                    man.MainDevice.Execute(upsertStatement, data);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Split rows are removed before head rows.
        /// </summary>
        static void DeleteZusatzkosten(Mandant man, short mandantId, int belId, int aenderungsNummer, Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode)
        {
            ZusatzkostenSplitItemData.DeleteAbf(man, mandantId, belId, aenderungsNummer, erfassungsart, saveMode);
            DeleteAbf(man, mandantId, belId, aenderungsNummer, erfassungsart, saveMode);
        }

        /// <summary>
        /// In standard mode the statement ignores AenderungsNr and deletes all rows of the Beleg.
        /// The parameter object always carries AenderungsNr, but only the archive clause uses it.
        /// </summary>
        static void DeleteAbf(Mandant man, short mandantId, int belId, int aenderungsNummer, Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode)
        {
            string table = GetTableName(erfassungsart, saveMode);

            string sql = $"DELETE FROM {table} ";
            if (saveMode == ZkEnum.SaveMode.Archive)
                sql += $" WHERE {ClauseBelegArchiv}";
            else
                sql += $" WHERE {ClauseBeleg}";

            var q = new { Mandant = mandantId, BelID = belId, AenderungsNr = aenderungsNummer };
            man.MainDevice.Execute(sql, q);
        }

        /// <summary>
        /// Shared by both public load overloads. When pos is null, the whole Beleg is loaded;
        /// otherwise only the splits of that position are loaded.
        /// </summary>
        static void LoadZusatzkosten(Mandant man, ZusatzkostenCollection zk, Beleg beleg, BelegPosition pos, bool isTransform)
        {
            try
            {
                bool isPos = pos != null;
                int belId = beleg.GetHandleOrHandleNew();
                int belPosId = pos?.GetHandleOrHandleNew() ?? 0;

                var aenderungsNummer = beleg.AenderungsNummer;

                // For a transform, the rows are read from the reference Beleg and reference
                // position instead of the current ones, while the change number still comes from
                // the current Beleg.
                if (isTransform)
                {
                    belId = beleg.HandleReferenzbeleg;
                    belPosId = pos?.HandleReferenz ?? 0;
                }

                ZkEnum.SaveMode saveMode = ZkEnum.SaveMode.Standard;

                // A change number above zero reads from the archive table, for example
                // AenderungsNr 3 reads the archive rows stored with AenderungsNr 3.
                if (aenderungsNummer > 0)
                    saveMode = ZkEnum.SaveMode.Archive;

                // Head rows always cover the whole Beleg; only the split rows are limited to the
                // position in position mode.
                IList<BelegeZusatzkostenDataItem> zkDataItemList = GetAbfData(man, man.Id, belId, aenderungsNummer, beleg.Erfassungsart, saveMode);
                IList<BelegeZusatzkostenSplitDataItem> zkSplitDataItemList;
                if (isPos)
                {
                    zkSplitDataItemList = ZusatzkostenSplitItemData.GetAbfData(man, man.Id, belId, belPosId, aenderungsNummer, beleg.Erfassungsart, saveMode);
                }
                else
                {
                    zkSplitDataItemList = ZusatzkostenSplitItemData.GetAbfData(man, man.Id, belId, aenderungsNummer, beleg.Erfassungsart, saveMode);
                }


                // Nach Beleg Id sortieren, damit keine neue Kostenart hinzugefügt wird, wenn für mehrere Belegpositionen die gleiche Kostenart angefallen ist
                zkDataItemList = zkDataItemList.OrderBy(p => p.BelID).ThenBy(p => p.ID).ToList();
                zkSplitDataItemList = zkSplitDataItemList.OrderBy(p => p.BelID).ThenBy(p => p.ID).ThenBy(p => p.SplitID).ThenBy(p => p.BelPosID).ToList();

                // Sorting puts head rows with the same ID next to each other, so in Beleg mode
                // only the first of them creates an item. Example: IDs 1, 1, 2 give two items. For
                // the second row with ID 1, item stays null and its splits are skipped, because
                // they were already attached while handling the first row.
                int prevId = -1;
                foreach (var zkDataItem in zkDataItemList)
                {
                    int id = zkDataItem.ID;
                    ZusatzkostenItem item = null;

                    #region Zusatzkosten

                    IList<int> rahvedtrgIdList = null;

                    if (isPos)
                    {
                        // Vorhandene zk holen
                        item = zk.FirstOrDefault(p => p.Id == id && p.Kostenart == zkDataItem.Kostenart);

                        // Wenn nicht vorhanden, neue anlegen
                        if (item == null)
                        {
                            if (zkDataItem.MitRahmenvertrag)
                            {
                                // Collects the distinct positive RahmenvertragId values from all
                                // loaded split rows, not only from this ID. Null or non-positive
                                // values are dropped.
                                rahvedtrgIdList = zkSplitDataItemList.Where(s => s.RahmenvertragId.GetValueOrDefault() > 0).Select(s => s.RahmenvertragId.GetValueOrDefault()).Distinct().ToList();
                            }

                            item = new ZusatzkostenItem(man, zk);
                            // erst copy, wg. rahmenvertrag, falls zwei identische raubu splits besitzt (wegen rv-zugehörigkeit)
                            item.CopyFrom(zkDataItem);
                            // In position mode the calculator sees only the requested position.
                            item.InitializeKostenCalculator(man, beleg, new List<BelegPosition> { pos }, rahvedtrgIdList);
                            zk.Add(item);
                        }
                    }
                    else
                    {
                        if (prevId != id)
                        {
                            if (zkDataItem.MitRahmenvertrag)
                            {
                                rahvedtrgIdList = zkSplitDataItemList.Where(s => s.RahmenvertragId.GetValueOrDefault() > 0).Select(s => s.RahmenvertragId.GetValueOrDefault()).Distinct().ToList();
                            }

                            item = new ZusatzkostenItem(man, zk);
                            // erst copy, wg. rahmenvertrag, falls zwei identische raubu splits besitzt (wegen rv-zugehörigkeit)
                            item.CopyFrom(zkDataItem);

                            // Only positions that have a split row for this head ID feed the
                            // calculator. Example: split rows for positions 10 and 12 under ID 5
                            // give a list of those two positions, even if the Beleg has more.
                            var belPosIdList = zkSplitDataItemList.Where(p => p.BelID == zkDataItem.BelID && p.ID == zkDataItem.ID).Select(p => p.BelPosID).Distinct().ToList();
                            var posList = beleg.Positionen.Where(p => belPosIdList.Contains(p.GetHandleOrHandleNew())).ToList();

                            item.InitializeKostenCalculator(man, beleg, posList, rahvedtrgIdList);
                            zk.Add(item);

                            prevId = id;
                        }
                    }

                    #endregion

                    #region Zusatzkosten Split

                    // ZusatzkostenSplit Items holen
                    if (zkSplitDataItemList.Any(s => s.BelID == zkDataItem.BelID && s.ID == zkDataItem.ID))
                    {
                        foreach (var zkSplitDataItem in zkSplitDataItemList.Where(s => s.BelID == zkDataItem.BelID && s.ID == zkDataItem.ID))
                        {
                            if (!isPos)
                            {
                                // In Beleg mode each split is matched to its position by both the
                                // Beleg handle and the position handle. A split with no matching
                                // position aborts the whole load.
                                pos = beleg.Positionen.FirstOrDefault(p => p.GetBelegHandleOrHandleNew() == zkSplitDataItem.BelID && p.GetHandleOrHandleNew() == zkSplitDataItem.BelPosID);
                                if (pos == null) throw new OfficeLineException("Belegposition konnte nicht ermittelt werden.");
                            }

                            if (item != null)
                            {
                                var zkSplitItem = new ZusatzkostenSplitItem(man, pos, item.ZusatzkostenSplit);

                                // A split item without a calculator stops the load with error
                                // 25020.
                                if (zkSplitItem.KostenCalculator == null)
                                    throw new OfficeLineException(25020, "KostenCalculator ist nicht initialisiert.");

                                // The split item is filled from the row only after the calculator
                                // check passes.
                                zkSplitItem.CopyFrom(zkSplitDataItem);
                                item.ZusatzkostenSplit.Add(zkSplitItem);

                                // pos is reset so the next split looks up its own position; in
                                // position mode the caller's position is kept for every split.
                                if (!isPos)
                                    pos = null;
                            }

                            // The item is marked unchanged after each split is added, so freshly
                            // loaded data does not count as edited.
                            if (item != null)
                                item.Dirty = false;
                        }

                        // Basis erst für die gesamte Position ausrechnen, wenn alle Splits geladen sind
                        item?.KostenCalculator.CalculateUmlageBasis(item);
                    }

                    #endregion

                }

                // The collection is marked unchanged only after every row has loaded without
                // error.
                zk.Dirty = false;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns an empty list when no rows match. In standard mode aenderungsNummer is not used
        /// at all.
        /// </summary>
        private static IList<BelegeZusatzkostenDataItem> GetAbfData(Mandant man, short mandantId, int belId, int aenderungsNummer, Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode)
        {
            var tableName = GetTableName(erfassungsart, saveMode);

            string sql = $"SELECT * FROM {tableName}";

            object parameters;
            if (saveMode == ZkEnum.SaveMode.Archive)
            {
                sql += $" WHERE {ClauseBelegArchiv}";
                parameters = new { Mandant = mandantId, BelID = belId, AenderungsNr = aenderungsNummer };
            }
            else
            {
                sql += $" WHERE {ClauseBeleg}";
                parameters = new { Mandant = mandantId, BelID = belId };
            }
            IList<BelegeZusatzkostenDataItem> zkDataItemList = new List<BelegeZusatzkostenDataItem>();
            zkDataItemList.AddRange(man.MainDevice.Query<BelegeZusatzkostenDataItem>(sql, parameters));

            return zkDataItemList;
        }

        /// <summary>
        /// The standard-table inserts leave out AenderungsNr, while the archive inserts include it.
        /// </summary>
        private static Dictionary<string, string> GetSqlInsertStrings(object entity)
        {
            var result = new Dictionary<string, string>();

            // EK Standard
            var table = GetTableName(Erfassungsart.Einkauf, ZkEnum.SaveMode.Standard);
            var insertSql = SqlBuilder.GetSqlInsertString(entity, table, ignoreProperties: IgnoreProperties);
            result.Add(table, insertSql);

            // VK Standard
            table = GetTableName(Erfassungsart.Verkauf, ZkEnum.SaveMode.Standard);
            insertSql = SqlBuilder.GetSqlInsertString(entity, table, ignoreProperties: IgnoreProperties);
            result.Add(table, insertSql);

            // EK Archiv
            table = GetTableName(Erfassungsart.Einkauf, ZkEnum.SaveMode.Archive);
            insertSql = SqlBuilder.GetSqlInsertString(entity, table);
            result.Add(table, insertSql);

            // VK Archiv
            table = GetTableName(Erfassungsart.Verkauf, ZkEnum.SaveMode.Archive);
            insertSql = SqlBuilder.GetSqlInsertString(entity, table);
            result.Add(table, insertSql);

            return result;
        }

        /// <summary>
        /// The standard updates match on Mandant, BelID and ID; the archive updates also match on
        /// AenderungsNr, so only the row of that change number is updated.
        /// </summary>
        private static Dictionary<string, string> GetSqlUpdateStrings(object entity)
        {
            var result = new Dictionary<string, string>();

            // EK Standard
            var table = GetTableName(Erfassungsart.Einkauf, ZkEnum.SaveMode.Standard);
            var updateSql = SqlBuilder.GetSqlUpdateString(entity, table, Clause, ignoreProperties: IgnoreProperties);
            result.Add(table, updateSql);

            // VK Standard
            table = GetTableName(Erfassungsart.Verkauf, ZkEnum.SaveMode.Standard);
            updateSql = SqlBuilder.GetSqlUpdateString(entity, table, Clause, ignoreProperties: IgnoreProperties);
            result.Add(table, updateSql);

            // EK Archiv
            table = GetTableName(Erfassungsart.Einkauf, ZkEnum.SaveMode.Archive);
            updateSql = SqlBuilder.GetSqlUpdateString(entity, table, ClauseArchiv);
            result.Add(table, updateSql);

            // VK Archiv
            table = GetTableName(Erfassungsart.Verkauf, ZkEnum.SaveMode.Archive);
            updateSql = SqlBuilder.GetSqlUpdateString(entity, table, ClauseArchiv);
            result.Add(table, updateSql);

            return result;
        }

        /// <summary>
        /// Runs the UPDATE first and runs the INSERT only when the UPDATE touched no row. Example:
        /// a new ID updates 0 rows, so it is inserted. A table name outside the four prepared ones
        /// throws KeyNotFoundException from the dictionary lookup.
        /// </summary>
        private static string GetUpsertStatement(string table)
        {
            return $"{UpdateStatements[table]}; IF (@@ROWCOUNT = 0) BEGIN {InsertStatements[table]} END";
        }
    }
}
