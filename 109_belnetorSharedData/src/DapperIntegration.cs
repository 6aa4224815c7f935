/*
 * Runs Dapper queries and, for entity types derived from UserDefinedFieldEntityBase, also fills
 * their user-defined fields from result columns of the same name. QueryWithUserFields picks the
 * path by type. Other types go straight to Dapper's Query. Entity types first load the field
 * definitions through UserDefinedFieldsProvider, then ReadWithUserFields parses each row and lets
 * ReadUserFields copy the matching columns into that row's own field collection.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// Dapper queries that also fill the user-defined fields of UserDefinedFieldEntityBase entities
    /// from the columns of the same name.
    /// </summary>
    public static class DapperIntegration
    {
        /// <summary>
        /// Every result column is checked by name; columns that are not fields are skipped, and
        /// fields with no column keep the value their collection already had.
        /// </summary>
        private static void ReadUserFields(IDataReader reader, UserDefinedFieldsCollection userFields)
        {
            for (int x = 0; x < reader.FieldCount; x++)
            {
                string name = reader.GetName(x);
                if (userFields.Contains(name))
                    userFields[name].Value = reader.IsDBNull(x) ? null : reader[x]; // a database NULL is null, as Dapper reads it for properties
            }
        }

        /// <summary>
        /// All rows are collected into a list before returning, which matters because
        /// QueryWithUserFields disposes the reader as soon as this call returns.
        /// </summary>
        public static IEnumerable<T> ReadWithUserFields<T>(this IDataReader reader, UserDefinedFieldsCollection userFields) where T : new()
        {
            var list = new List<T>();
            var parser = reader.GetRowParser<T>();
            while (reader.Read())
            {
                var item = parser(reader);
                // With a null collection, or for non-entity items, rows are only parsed and added
                // unchanged.
                if (item is UserDefinedFieldEntityBase udObj && userFields != null)
                {
                    // Each row gets the result of its own Clone call rather than the shared
                    // instance passed in.
                    udObj.UserDefinedFields = userFields.Clone();
                    ReadUserFields(reader, udObj.UserDefinedFields);
                }
                list.Add(item);
            }
            return list;
        }

        public static IEnumerable<T> QueryWithUserFields<T>(this IDbConnection conn, string sql, object param = null, IDbTransaction transaction = null, bool buffered = true, int? commandTimeout = null, CommandType? commandType = null) where T : new()
        {
            // Non-entity types skip the field lookup entirely and keep Dapper's buffered option;
            // the entity path always builds a full list.
            if (!typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)))
                return conn.Query<T>(sql, param, transaction, buffered, commandTimeout, commandType);

            // The throwaway new T exists only to read its field class name, which is why T needs a
            // parameterless constructor.
            var userFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, transaction, ((UserDefinedFieldEntityBase)(object)new T()).UserDefinedFieldsClassName);
            using (var reader = conn.ExecuteReader(sql, param, transaction, commandTimeout, commandType))
                return reader.ReadWithUserFields<T>(userFields);
        }

        public static T QueryWithUserFieldsFirstOrDefault<T>(this IDbConnection conn, string sql, object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null) where T : new()
        {
            // Buffering is forced, so every row is read even though only the first is returned.
            return QueryWithUserFields<T>(conn, sql, param, transaction, true, commandTimeout, commandType).FirstOrDefault();
        }

        /// <summary>True when the query returns a row.</summary>
        public static bool Exists(this IDbConnection conn, string sql, object param = null, IDbTransaction trans = null, int? commandTimeout = null)
        {
            // Only the first row is read before the reader is disposed.
            using (var reader = conn.ExecuteReader(sql, param, trans, commandTimeout))
                return reader.Read();
        }
    
        /// <summary>
        /// Next number of a counter through a TAN procedure (152's GetTan, called as DapperIntegration.GetTan by 026).
        /// </summary>
        public static int GetTan(IDbConnection conn, short manId, string tanProcedureName, string key, int increment = 1, IDbTransaction transaction = null)
        {
            return belnetor.Extensions.Data.DapperIntegration.GetTan(conn, manId, tanProcedureName, key, increment, transaction);
        }
    }
}
