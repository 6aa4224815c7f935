/*
 * Loads order templates from three stored procedures, joins them and links each child row to its
 * root by HauptId. It also loads a single switch template and replaces the stored hierarchy for a
 * Mandant. The PPS rows have their article numbers trimmed before joining. When the
 * bill-of-material query fails, the hierarchy validator runs so its message can be logged before
 * the original error is rethrown.
 */
using belnetor.Shared;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.ExceptionServices;

namespace belnetor.Disposition
{
    public class AutoDispoData
    {
        public static IEnumerable<AutoDispoItem> GetAuftraegeTemplates(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var ppsItems = GetPpsTemplatesInternal(conn, trans, manId);
            var auftragsItems = GetAuftraegeTemplatesInternal(conn, trans, manId);
            var stuecklistenItems = GetStuecklistenAuftraegeTemplatesInternal(conn, trans, manId);

            //hack for 2019
            foreach (var i in ppsItems)
                i.Artikelnummer = i.Artikelnummer.Trim();

            // Rows are joined PPS first, then orders, then bill-of-material rows, and
            // StructureAuftraege needs each root to come before its children in this combined
            // sequence.
            var productionItems = ppsItems.ToList();

            productionItems.AddRange(auftragsItems);
            productionItems.AddRange(stuecklistenItems);

            return StructureAuftraege(productionItems);

        }

        public static AutoDispoItem GetSwitchAuftraegTemplate(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string variante)
        {
            var switchAuftraegeItems = conn.Query<AutoDispoItem>("abaProcDisAutoDispoPpsSwitchAuftraegeTemplate", new { Mandant = manId, Artikelnummer = artikelnummer, AuspraegungId = auspraegungId, VarianteIst = variante }, transaction: trans, commandType: CommandType.StoredProcedure, buffered: true);

            var switchAuftragsStammHierarchyItems = StructureAuftraege(switchAuftraegeItems);

            // Returns null when the procedure yields no root; with several roots only the first is
            // kept.
            if (!switchAuftragsStammHierarchyItems.Any())
                return null;

            return switchAuftragsStammHierarchyItems.First();

        }

        public static void BulkInsert(IDbConnection conn, IDbTransaction trans, short mandant, IEnumerable<AutoDispoItem> items)
        {
            var connection = conn as System.Data.SqlClient.SqlConnection;
            if (connection == null)
                throw new NotSupportedException("Only SqlConnection Supported");

            // Both the delete and the bulk insert receive the same transaction, so the Mandant's
            // rows are replaced rather than appended to.
            conn.Execute("delete from abaDisAutoDispoHierarchie where mandant = @mandant", new { Mandant = mandant }, transaction: trans, commandTimeout: 0);

            connection.BulkInsert("abaDisAutoDispoHierarchie", items, transaction: trans as System.Data.SqlClient.SqlTransaction);
        }

        /// <summary>
        /// Each row without InternalParentId becomes a root keyed by HauptId; every other row goes
        /// to AddSubItem of the root with its HauptId, and InternalParentId is only tested for
        /// null. Example: root A and child B sharing HauptId G give one value A holding B. If B
        /// came first, the dictionary lookup throws KeyNotFoundException, and a second root with
        /// the same HauptId throws ArgumentException.
        /// </summary>
        private static IEnumerable<AutoDispoItem> StructureAuftraege(IEnumerable<AutoDispoItem> items)
        {
            var productionItemsTemp = new Dictionary<Guid, AutoDispoItem>();

            foreach (var i in items)
            {
                if (i.InternalParentId == null)
                {
                    productionItemsTemp.Add(i.HauptId, i);
                }
                else
                {
                    var parent = productionItemsTemp[i.HauptId];
                    parent.AddSubItem(i);
                }
            }
            return productionItemsTemp.Values;
        }

        #region private execution functions

        private static IEnumerable<AutoDispoItem> GetPpsTemplatesInternal(IDbConnection conn, IDbTransaction trans, short manId) => conn.Query<AutoDispoItem>("abaProcDisAutoDispoPpsTemplate", new { Mandant = manId, VertriebRealTime = DateTime.Today }, transaction: trans, commandType: CommandType.StoredProcedure, buffered: true);
        private static IEnumerable<AutoDispoItem> GetAuftraegeTemplatesInternal(IDbConnection conn, IDbTransaction trans, short manId) => conn.Query<AutoDispoItem>("abaProcDisAutoDispoAuftraegeTemplate", new { Mandant = manId, VertriebRealTime = DateTime.Today }, transaction: trans, commandType: CommandType.StoredProcedure, buffered: true);

        private static IEnumerable<AutoDispoItem> GetStuecklistenAuftraegeTemplatesInternal(IDbConnection conn, IDbTransaction trans, short manId)
        {
            try
            {
                return conn.Query<AutoDispoItem>("abaProcDisAutoDispoStuecklistenTemplate", new { Mandant = manId, VertriebRealTime = DateTime.Today }, transaction: trans, commandType: CommandType.StoredProcedure, buffered: true);
            }
            catch (Exception ex)
            {

                // If validation rejects the hierarchy with an ArgumentException, its message is
                // written through LogStart and the query's own exception is rethrown with its
                // stack trace. If validation passes, throw rethrows it as well, and any other
                // validation exception escapes instead.
                try
                {
                    AutoDispoValidator.ValidateStuecklistenHierarchie(conn, trans, manId);
                }
                catch (ArgumentException ex2)
                {
                    AusfuerungsZeitenData.LogStart(conn, trans, manId, ex2.Message);
                    ExceptionDispatchInfo.Capture(ex).Throw();
                }

                throw;
            }


        }

        #endregion

    }
}
