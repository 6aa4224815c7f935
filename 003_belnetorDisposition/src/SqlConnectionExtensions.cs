/*
 * Copies a sequence of objects into a SQL Server table with SqlBulkCopy. Each public property maps
 * to the destination column of the same name, except properties marked SqlIgnorePropertyAttribute
 * and those named in an optional comma list. FastMember's ObjectReader streams the items to the
 * server as a data reader. A closed connection is opened for the copy and closed again afterwards;
 * an open one stays open.
 */
using belnetor.Shared.Data;
using FastMember;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;

namespace belnetor.Disposition
{
    public static class SqlConnectionExtensions
    {
        public static void BulkInsert<T>(this SqlConnection conn, string destinationTable, IEnumerable<T> items, string bulkIgnoreProperties = null, int? commandTimeout = null, SqlTransaction transaction = null)
        {
            // The caller's connection state is recorded so the finally block closes only a
            // connection this method opened.
            var wasOpen = conn.State == System.Data.ConnectionState.Open;
            if (!wasOpen) conn.Open();

            try
            {
                // A supplied transaction must belong to conn, and the copy then commits or rolls
                // back with it.
                using (var bulkCopy = new SqlBulkCopy(conn, SqlBulkCopyOptions.Default, transaction))
                {
                    if (commandTimeout.HasValue)
                    {
                        bulkCopy.BulkCopyTimeout = commandTimeout.Value;
                    }

                    if (string.IsNullOrEmpty(bulkIgnoreProperties))
                    {
                        foreach (PropertyInfo pinfo in typeof(T).GetProperties().Where(a => !Attribute.IsDefined(a, typeof(SqlIgnorePropertyAttribute))))
                        {
                            // Once any mapping is added, SqlBulkCopy copies only mapped columns,
                            // so the remaining destination columns must accept defaults or nulls.
                            bulkCopy.ColumnMappings.Add(pinfo.Name, pinfo.Name);
                        }
                    }
                    else
                    {
                        // Names are trimmed and compared case-insensitively, so "Id, name"
                        // excludes the properties Id and Name.
                        var propertiesToBulkIgnore = bulkIgnoreProperties.Split(',').Select(a => a.Trim().ToLower()).ToArray();

                        foreach (PropertyInfo pinfo in typeof(T).GetProperties().Where(a => !Attribute.IsDefined(a, typeof(SqlIgnorePropertyAttribute))))
                        {
                            if (!propertiesToBulkIgnore.Contains(pinfo.Name.ToLower()))
                                bulkCopy.ColumnMappings.Add(pinfo.Name, pinfo.Name);
                        }
                    }

                    using (var rdr = ObjectReader.Create(items))
                    {
                        bulkCopy.DestinationTableName = destinationTable;
                        bulkCopy.WriteToServer(rdr);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                if (!wasOpen) conn.Close();
            }
        }
    }
}
