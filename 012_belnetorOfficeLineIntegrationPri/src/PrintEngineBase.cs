/*
 * Holds the shared state of one print run against a mandant's database: the mandant, a table item
 * index, an info-print preparation flag, a print mode, a running print index and the list of sub
 * data sources in use. New must be called first, because ConnectionID and the database helpers
 * read the mandant it stores. The helpers check for tables and columns in SQL Server catalog
 * views, test for rows, delete print-table rows scoped by connection id and run command lists.
 * They log failures instead of throwing them.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using static belnetor.OfficeLine.Integration.abaEnum;

namespace belnetor.OfficeLine.Integration.Print
{
    public class PrintEngineBase
    {
        private Mandant _man;
        private DruckModusAbf _druckmodus;
        /// <summary>
        /// Running counter advanced by NextDruckIndex; New resets it to 0.
        /// </summary>
        private short _druckIndex;
        private int _currentTableItemIndex;
        private bool _prepareInfoDruck;
        /// <summary>
        /// Holds the caller's list reference, so entries added later are visible to whoever passed
        /// the list in.
        /// </summary>
        private List<string> _usedSubDataSources;
        private Renlarex.OfficeLine.Shared.ParameterBag _bag;

        public Mandant Mandant { get { return _man; } }
        public DruckModusAbf DruckModus { get { return _druckmodus; } }
        public short DruckIndex { get { return _druckIndex; } }
        public int currentTableItemIndex { get { return _currentTableItemIndex; } }
        public bool PrepareInfoDruck { get { return _prepareInfoDruck; } }
        public List<string> UsedSubDataSources { get {  return _usedSubDataSources; } }
        public int ConnectionID
        {
            get
            {
                // While an info print is being prepared the id is 0, so rows written then carry
                // ConnID 0 instead of the session's connection id.
                if (!_prepareInfoDruck)
                    return _man.MultiUserServiceMain.ConnectionId;
                else
                    return 0;
            }
        }

        public Renlarex.OfficeLine.Shared.ParameterBag Bag
        {
            get
            {
                // Created lazily on first read and reused after that.
                if (_bag == null )_bag = new Renlarex.OfficeLine.Shared.ParameterBag();
                return _bag;
            }
        }

        public void New(Mandant man, int currentTableItemIndex, List<string> usedSubDataSources)
        {
            // Delegates with prepareInfoDruck false, so ConnectionID returns the live connection
            // id.
            New(man, currentTableItemIndex, false, usedSubDataSources);
        }

        public void New(Mandant man, int currentTableItemIndex, bool prepareInfoDruck, List<string> usedSubDataSources)
        {
            // Rejects a null mandant up front, because ConnectionID and all database lookups
            // dereference it.
            if (man == null)
                throw new ArgumentNullException("Mandant für PrintEngine");
            _man = man;
            _currentTableItemIndex = currentTableItemIndex;
            _prepareInfoDruck = prepareInfoDruck;
            _druckIndex = 0;
            _usedSubDataSources = usedSubDataSources;
			// Both existence caches are reset, so a reused engine checks tables and columns
			// against the database again.
			_tableCache = new List<string>();
            _fieldCache = new List<string>();
		}

        /// <summary>
        /// Holds only table names confirmed to exist. A missing table is not cached and is queried
        /// again on every call.
        /// </summary>
        private List<String> _tableCache = new List<string>();


        /// <summary>
        /// PrintTableExists überprüft ob der Datenspeicher vorhanden ist
        /// </summary>
        public bool PrintTableExists(string tableName)
        {
            if (_tableCache.Contains(tableName))
                return true;

            StringBuilder clause = new StringBuilder();
            // OBJECT_ID with type 'U' matches only user tables, so a view of that name counts as
            // absent.
            clause.AppendFormat("object_id = OBJECT_ID({0}, 'U')", SqlStrings.ToSqlString(tableName));
            if (!_man.MainDevice.GenericConnection.Lookup.RowExists("name", "sys.objects", clause.ToString()))
                return false;

            _tableCache.Add(tableName);
            return true;
        }

        private List<String> _fieldCache = new List<string>();

        public bool PrintTableFieldExists(string tableName, string fieldName)
        {
            // The cache key joins table and column with '::', so table T and column Nr become
            // 'T::Nr'. Only positive results are stored.
            if (_fieldCache.Contains($"{tableName}::{fieldName}"))
                return true;

            StringBuilder clause = new StringBuilder();
            clause.AppendFormat("syscolumns.name = {0}", SqlStrings.ToSqlString(fieldName));
            // The syscolumns and sysobjects compatibility views are joined on id, so the column
            // must belong to the named table.
            clause.Append(" AND EXISTS (SELECT 1 FROM sysobjects");
            clause.Append("             WHERE syscolumns.id = sysobjects.id");
            clause.AppendFormat("        AND sysobjects.name = {0})", SqlStrings.ToSqlString(tableName));
            if (!_man.MainDevice.GenericConnection.Lookup.RowExists("name", "syscolumns", clause.ToString()))
                return false;

            _fieldCache.Add($"{tableName}::{fieldName}");
            return true;
        }

        public bool RowExists(string tableName, string clause)
        {
            // Tests for any row matching the caller's clause, reading the ConnID column; the
            // clause is used exactly as given.
            return _man.MainDevice.GenericConnection.Lookup.RowExists("ConnID", tableName, clause);
        }

        /// <summary>
        /// ClearPrintTableData löscht den Datenteil einer Druck-Tabelle
        /// </summary>
        public void ClearPrintTableData(string tableName)
        {
            ClearPrintTableData(tableName, "");
        }

        /// <summary>
        /// ClearPrintTableData löscht den Datenteil einer Druck-Tabelle
        /// </summary>
        public void ClearPrintTableData(string tableName, string clause)
        {
            try
            {
                Tools.TraceLog().Information(string.Format(Properties.Resources.TraceLogPrintInitTables, tableName));
                StringBuilder sql = new StringBuilder();
                sql.AppendFormat("DELETE FROM {0}", tableName);
                // An empty clause falls back to deleting only this connection's rows. A non-empty
                // clause replaces that filter entirely, so it must scope the delete itself.
                if (clause.Length > 0)
                    sql.AppendFormat(" WHERE {0}", clause);
                else
                    sql.AppendFormat(" WHERE ConnID = {0}", ConnectionID);

                _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString());
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so callers cannot tell whether the delete ran.
                Tools.TraceLog().Error(ex.Message);
            }
        }

        public void SetDruckModus(DruckModusAbf value)
        {
            _druckmodus = value;
        }

        public int NextDruckIndex()
        {
            // Pre-increment: the first call after New returns 1.
            _druckIndex++;
            return _druckIndex;
        }

        public void ExecuteCommandList(List<IGenericCommand> commandList)
        {
            if (commandList == null)
                return;
            // Each command runs on its own; a failure is logged and the loop goes on with the next
            // command.
            foreach (IGenericCommand cmd in commandList)
            {
                try
                {
                    Tools.TraceLog().Information(string.Format(Properties.Resources.TraceLogPrintExecuteCommand, cmd.DynamicSql));
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Tools.TraceLog().Error(ex.Message);
                }
            }
        }
    }
}
