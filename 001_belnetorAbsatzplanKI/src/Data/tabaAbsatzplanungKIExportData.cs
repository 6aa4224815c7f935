/*
 * Replaces the export selection of one connection, meaning the rows in tabaAbsatzplanungKIExport
 * for a Mandant and ConnId, which MapperData joins in Auswahl mode. Insert deletes the old rows
 * and adds each new one with its own statement, opening and committing its own transaction when
 * none is passed. Insert2 runs the delete and then a bulk copy under the caller's transaction,
 * using CreateDataTable to turn the items into a DataTable.
 */
using belnetor.AbsatzplanKI.Entities;
using belnetor.AbsatzplanKI.Extensions;
using belnetor.Shared.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.AbsatzplanKI.Data
{
    public class tabaAbsatzplanungKIExportData
    {
        public const string TableExport = "tabaAbsatzplanungKIExport";
        public const string TableFieldsExport = "Mandant, ConnId, Artikelnummer, AuspraegungId";

        private static readonly string InsertStatementExport = SqlBuilder.GetSqlInsertString(new tabaAbsatzplanungKIExportItem(), tableName: TableExport, addProperties: TableFieldsExport);

        public static void Insert(IDbConnection conn, IDbTransaction trans, List<tabaAbsatzplanungKIExportItem> exportItems, short mandantId, int connId)
        {
            // transBegun marks a transaction owned by this method; only such a transaction is
            // committed, rolled back or disposed here.
            bool transBegun = false;
            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    transBegun = true;
                }

                // Alle Exportinformationen für diesen Arbeitsplatz löschen
                string commandText = @"DELETE FROM tabaAbsatzplanungKIExport WHERE Mandant = @Mandant AND ConnId = @ConnId";
                // The delete uses the method arguments, but each inserted row takes Mandant and
                // ConnId from its item. The new rows therefore replace the deleted set only when
                // the items carry the same values.
                conn.Execute(commandText, new { Mandant = mandantId, ConnId = connId }, trans);

                // Hinzufügen der Artikel/Ressourcen, welche für den Export vorgesehen sind
                commandText = "insert into tabaAbsatzplanungKIExport (Mandant, ConnId, Artikelnummer, AuspraegungId) values (@Mandant, @ConnId, @Artikelnummer, @AuspraegungID)";
                foreach (var exportItem in exportItems)
                {
                    conn.Execute(commandText, new { Mandant = exportItem.Mandant, ConnId = exportItem.ConnId, Artikelnummer = exportItem.Artikelnummer, AuspraegungID = exportItem.AuspraegungId }, trans);
                }

                if (transBegun)
                {
                    trans.Commit();
                    trans.Dispose();
                }

                // Cleared after the commit so the finally block does not roll back. If a step
                // throws before this point, it stays true and the finally block rolls back and
                // disposes the owned transaction.
                transBegun = false;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (transBegun)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                }
            }
        }

        /// <summary>
        /// Starts no transaction of its own, so the delete and the bulk copy run under whatever
        /// trans the caller passes.
        /// </summary>
        public static void Insert2(IDbConnection conn, IDbTransaction trans, List<tabaAbsatzplanungKIExportItem> exportItems, short mandantId, int connId)
        {
            try
            {
                // Alle Exportinformationen für diesen Arbeitsplatz löschen
                string commandText = @"DELETE FROM tabaAbsatzplanungKIExport WHERE Mandant = @Mandant AND ConnId = @ConnId";
                conn.Execute(commandText, new { Mandant = mandantId, ConnId = connId }, trans);

                BulkInsert(conn, trans, exportItems);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Only a SqlConnection is accepted; other connections raise NotSupportedException, and the
        /// transaction is cast to SqlTransaction.
        /// </summary>
        private static void BulkInsert(IDbConnection conn, IDbTransaction trans, IEnumerable<tabaAbsatzplanungKIExportItem> items)
        {
            SqlConnection sqlconn = conn as SqlConnection;

            if (sqlconn == null)
                throw new NotSupportedException("Only SqlConnection Supported");

            DataTable dt = CreateDataTable(items);

            sqlconn.BulkInsert(TableExport, items, dt, transaction: trans as SqlTransaction);
        }

        /// <summary>
        /// Same reflection mapping as in VorhersageData, but the table is named after TableExport;
        /// property names become the column names.
        /// </summary>
        private static DataTable CreateDataTable<T>(IEnumerable<T> list)
        {
            Type type = typeof(T);
            var properties = type.GetProperties();

            DataTable dataTable = new DataTable();
            dataTable.TableName = TableExport;
            foreach (var info in properties)
            {
                dataTable.Columns.Add(new DataColumn(info.Name, Nullable.GetUnderlyingType(info.PropertyType) ?? info.PropertyType));
            }

            foreach (var entity in list)
            {
                object[] values = new object[properties.Length];
                for (int i = 0; i < properties.Length; i++)
                {
                    values[i] = properties[i].GetValue(entity);
                }

                dataTable.Rows.Add(values);
            }

            return dataTable;
        }
    }
}
