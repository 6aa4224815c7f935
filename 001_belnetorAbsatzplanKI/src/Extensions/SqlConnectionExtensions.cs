/*
 * Extension method that bulk-copies the rows of a DataTable into a named server table with
 * SqlBulkCopy. It opens the connection if needed and closes it only if it opened it itself.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;

namespace belnetor.AbsatzplanKI.Extensions
{
    public static class SqlConnectionExtensions
    {
        public static void BulkInsert<T>(this SqlConnection conn, string destinationTable, IEnumerable<T> items, DataTable dataTable, string bulkIgnoreProperties = null, int? commandTimeout = null, SqlTransaction transaction = null)
        {
            // Records whether the connection was opened here, so a connection the caller had
            // already opened stays open after the copy.
            bool ClosConnectionAfterwards = false;
            if (conn.State != ConnectionState.Open)
            {
                ClosConnectionAfterwards = true;
                conn.Open();
            }

            try
            {
                using (var sqlbulk = new SqlBulkCopy(conn, SqlBulkCopyOptions.Default, transaction))
                {
                    // Without a value, SqlBulkCopy keeps its default timeout of 30 seconds.
                    if (commandTimeout.HasValue)
                    {
                        sqlbulk.BulkCopyTimeout = commandTimeout.Value;
                    }
                    sqlbulk.DestinationTableName = destinationTable;
                    // No column mappings are added, so DataTable columns are matched to table
                    // columns by position.
                    sqlbulk.WriteToServer(dataTable);
                }
            }
            catch (Exception err)
            {
                throw err;
            }
            finally
            {
                if (ClosConnectionAfterwards) conn.Close();
            }
        }
    }
}
