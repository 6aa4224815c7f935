/*
 * Reads, deletes and upserts split rows in four tables that GetTableName picks from the
 * Erfassungsart (EKFaktura versus anything else) and the SaveMode (Standard versus anything else,
 * which means archive). Insert and update SQL for all four tables is built once into static
 * dictionaries keyed by table name, using a BelegeZusatzkostenSplitDataItem template. UpsertAbf
 * runs the update for each item and falls back to the insert when no row matched. In archive mode,
 * reads and deletes also filter on AenderungsNr.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    public static class ZusatzkostenSplitItemData
    {
        /// <summary>
        /// Document-level filter: every row of one BelID for the Mandant.
        /// </summary>
        private const string ClauseBeleg = "Mandant=@Mandant AND BelID=@BelID";

        private static string ClauseBelegArchiv = "Mandant=@Mandant AND BelID=@BelID AND AenderungsNr=@AenderungsNr";

        /// <summary>
        /// Full row key used by the update statements of the standard tables.
        /// </summary>
        private const string Clause = "Mandant=@Mandant AND BelID=@BelID AND ID=@ID AND SplitID=@SplitID AND BelPosID=@BelPosID";

        private static string ClauseArchiv = "Mandant=@Mandant AND BelID=@BelID AND ID=@ID AND SplitID=@SplitID AND BelPosID=@BelPosID AND AenderungsNr=@AenderungsNr";

        /// <summary>
        /// Appended after either document clause when a single position is requested.
        /// </summary>
        private const string ClauseAndBelPos = " AND BelPosID=@BelPosID";

        // AenderungsNr is nulled if deleted, Updates:
        private const string IgnoreProperties = nameof(Entities.BelegeZusatzkostenSplitDataItem.AenderungsNr) + "," +
                   nameof(Entities.BelegeZusatzkostenSplitDataItem.ReferenzTyp) + "," +
                   nameof(Entities.BelegeZusatzkostenSplitDataItem.ReferenzBelID) + "," +
                   nameof(Entities.BelegeZusatzkostenSplitDataItem.ReferenzBelPosID);

        // Arvchiv will always have AenderungsNr:
        private const string IgnorePropertiesArchiv = nameof(Entities.BelegeZusatzkostenSplitDataItem.ReferenzTyp) + "," +
                   nameof(Entities.BelegeZusatzkostenSplitDataItem.ReferenzBelID) + "," +
                   nameof(Entities.BelegeZusatzkostenSplitDataItem.ReferenzBelPosID);

        /// <summary>
        /// Any Erfassungsart other than EKFaktura gets the VK tables, and any SaveMode other than
        /// Standard gets the archive table. The statement dictionaries are keyed by exactly these
        /// four names.
        /// </summary>
        public static string GetTableName(
            Erfassungsart erfassungsart,
            ZkEnum.SaveMode saveMode)
        {
            if (erfassungsart == Erfassungsart.EKFaktura)
            {
                if (saveMode == ZkEnum.SaveMode.Standard)
                    return "abaEKBelegeZusatzkostenSplit";
                else
                    return "abaArchivEKBelegeZusatzkostenSplit";
            }
            else
            {
                if (saveMode == ZkEnum.SaveMode.Standard)
                    return "abaVKBelegeZusatzkostenSplit";
                else
                    return "abaArchivVKBelegeZusatzkostenSplit";
            }
        }

        internal static IList<Entities.BelegeZusatzkostenSplitDataItem> GetAbfData(
            Mandant man, 
            Int16 mandantId, 
            Int32 belId, 
            Int32 aenderungsNummer, 
            Erfassungsart erfassungsart, 
            ZkEnum.SaveMode saveMode)
        {
            // Position 0 means all positions of the document, because GetAbfData adds the position
            // filter only for a nonzero BelPosID.
            return GetAbfData(man, mandantId, belId, 0, aenderungsNummer, erfassungsart, saveMode);
        }

        internal static IList<Entities.BelegeZusatzkostenSplitDataItem> GetAbfData(
            Mandant man,
            Int16 mandantId,
            Int32 belId,
            Int32 belPosId,
            Int32 aenderungsNummer,
            Erfassungsart erfassungsart,
            ZkEnum.SaveMode saveMode)
        {
            String tableName = GetTableName(erfassungsart, saveMode);

            String sqlString = "SELECT * FROM " + tableName;
            Object param;

            // Archive rows are limited to one revision via AenderungsNr; the standard tables are
            // filtered without it.
            if (saveMode == ZkEnum.SaveMode.Archive)
            {
                sqlString += " WHERE " + ClauseBelegArchiv;
                param = new
                {
                    Mandant = mandantId,
                    BelID = belId,
                    BelPosID = belPosId,
                    AenderungsNr = aenderungsNummer
                };
            }
            else
            {
                sqlString += " WHERE " + ClauseBeleg;
                param = new
                {
                    Mandant = mandantId,
                    BelID = belId,
                    BelPosId = belPosId
                };
            }

            // Example: belPosId 12 gives WHERE Mandant=@Mandant AND BelID=@BelID AND
            // BelPosID=@BelPosID in standard mode. With belPosId 0, all positions are returned.
            if (belPosId != 0)
                sqlString += ClauseAndBelPos;

            // The query result is copied into a List, so the caller gets a materialized list.
            IList<Entities.BelegeZusatzkostenSplitDataItem> result = new List<Entities.BelegeZusatzkostenSplitDataItem>();
            result.AddRange(GenericDeviceDapper.Query<Entities.BelegeZusatzkostenSplitDataItem>(man.MainDevice, sqlString, param));

            return result;
        }

        /// <summary>
        /// Deletes all split rows of the document, and in archive mode only those of the given
        /// revision; no position filter is appended.
        /// </summary>
        internal static void DeleteAbf(
            Mandant man,
            Int16 mandantId,
            Int32 belId,
            Int32 aenderungsNummer,
            Erfassungsart erfassungsart,
            ZkEnum.SaveMode saveMode)
        {
            int belPosId = 0;

            string tableName = GetTableName(erfassungsart, saveMode);
            string sqlString = "DELETE FROM " + tableName;
            object param;

            if (saveMode == ZkEnum.SaveMode.Archive)
            {
                sqlString += " WHERE " + ClauseBelegArchiv;
                param = new
                {
                    Mandant = mandantId,
                    BelID = belId,
                    BelPosID = belPosId,
                    AenderungsNr = aenderungsNummer
                };
            }
            else
            {
                sqlString += " WHERE " + ClauseBeleg;
                param = new
                {
                    Mandant = mandantId,
                    BelID = belId,
                    BelPosId = belPosId
                };
            }

            GenericDeviceDapper.Execute(man.MainDevice, sqlString, param);
        }

        public static void UpsertAbf(Mandant man,
                                     IList<Entities.BelegeZusatzkostenSplitDataItem> zkSplitDataItems,
                                     Erfassungsart erfassungsart,
                                     ZkEnum.SaveMode saveMode)
        {
            // Bei Speichern ohne Chargen nicht verarbeiten.
            if (zkSplitDataItems == null)
                return;

            // Any failure is logged through TraceLog and rethrown with throw, which keeps the
            // original stack trace for the caller.
            try
            {
                string tableName = GetTableName(erfassungsart, saveMode);
                // The statement is looked up once per call and reused for every item, since all
                // items go to the same table.
                string sqlString = GetUpsertStatement(tableName);

                foreach (Entities.BelegeZusatzkostenSplitDataItem chargenData in zkSplitDataItems)
                {
                    // The item's own properties supply every parameter, including the key columns
                    // of the update's WHERE clause.
                    object param = chargenData;

                    // Use the generic device 'Execute'
                    GenericDeviceDapper.Execute(man.MainDevice, sqlString, param);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #region Statements

        /// <summary>
        /// The standard tables leave out AenderungsNr and the three reference columns, while the
        /// archive tables leave out only the reference columns, so an archive insert always writes
        /// AenderungsNr.
        /// </summary>
        private static Dictionary<string, string> GetSqlInsertStrings(object entity)
        {
            Dictionary<string, string> strings = new();

            string tableName = GetTableName(Erfassungsart.EKFaktura, ZkEnum.SaveMode.Standard);
            string statement = SqlBuilder.GetSqlInsertString(entity, tableName, ignoreProperties: IgnoreProperties);
            strings.Add(tableName, statement);

            tableName = GetTableName(Erfassungsart.VKFaktura, ZkEnum.SaveMode.Standard);
            statement = SqlBuilder.GetSqlInsertString(entity, tableName, ignoreProperties: IgnoreProperties);
            strings.Add(tableName, statement);

            tableName = GetTableName(Erfassungsart.EKFaktura, ZkEnum.SaveMode.Archive);
            statement = SqlBuilder.GetSqlInsertString(entity, tableName, ignoreProperties: IgnorePropertiesArchiv);
            strings.Add(tableName, statement);

            tableName = GetTableName(Erfassungsart.VKFaktura, ZkEnum.SaveMode.Archive);
            statement = SqlBuilder.GetSqlInsertString(entity, tableName, ignoreProperties: IgnorePropertiesArchiv);
            strings.Add(tableName, statement);

            return strings;
        }

        /// <summary>
        /// Standard tables match rows by Clause; archive tables use ClauseArchiv, which adds
        /// AenderungsNr, so only the same revision is updated.
        /// </summary>
        private static Dictionary<string, string> GetSqlUpdateStrings(object entity)
        {
            Dictionary<string, string> strings = new();

            string tableName = GetTableName(Erfassungsart.EKFaktura, ZkEnum.SaveMode.Standard);
            string statement = SqlBuilder.GetSqlUpdateString(entity, tableName, Clause, ignoreProperties: IgnoreProperties);
            strings.Add(tableName, statement);

            tableName = GetTableName(Erfassungsart.VKFaktura, ZkEnum.SaveMode.Standard);
            statement = SqlBuilder.GetSqlUpdateString(entity, tableName, Clause, ignoreProperties: IgnoreProperties);
            strings.Add(tableName, statement);

            tableName = GetTableName(Erfassungsart.EKFaktura, ZkEnum.SaveMode.Archive);
            statement = SqlBuilder.GetSqlUpdateString(entity, tableName, ClauseArchiv, ignoreProperties: IgnorePropertiesArchiv);
            strings.Add(tableName, statement);

            tableName = GetTableName(Erfassungsart.VKFaktura, ZkEnum.SaveMode.Archive);
            statement = SqlBuilder.GetSqlUpdateString(entity, tableName, ClauseArchiv, ignoreProperties: IgnorePropertiesArchiv);
            strings.Add(tableName, statement);

            return strings;
        }

        private static string GetUpsertStatement(string table)
        {
            // Example: if the update matches no row, @@ROWCOUNT is 0 and the insert runs in the
            // same batch. A table name that is not among the four dictionary keys throws
            // KeyNotFoundException.
            return UpdateStatements[table] + "; IF (@@ROWCOUNT = 0) BEGIN " + InsertStatements[table] + " END";
        }

        /// <summary>
        /// Static initializers run in textual order, and GetSqlUpdateStrings reads ClauseArchiv,
        /// which is a static field rather than a const. These dictionaries must therefore stay
        /// below it, or ClauseArchiv would still be null when they are built.
        /// </summary>
        private static readonly Dictionary<string, string> InsertStatements =
                    GetSqlInsertStrings(new Entities.BelegeZusatzkostenSplitDataItem());

        private static readonly Dictionary<string, string> UpdateStatements =
                    GetSqlUpdateStrings(new Entities.BelegeZusatzkostenSplitDataItem());

        #endregion
    }
}
