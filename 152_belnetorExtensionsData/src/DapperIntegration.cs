/*
 * Extends IDbConnection and IDataReader with Dapper reads that fill user-defined field
 * collections, TAN fetches from a stored procedure, and insert, update, upsert, delete and select
 * helpers. Their SQL is generated from an entity's SqlTableInstructionAttribute table name and its
 * [Key] properties. Generated statements are cached in one static concurrent dictionary keyed by a
 * prefix, the entity's runtime type and the operation, and the public helpers pass conn.Database
 * as the prefix. Writes go through Execute, which picks the parameter source. Key selects go
 * through QueryWithUserFieldsFirstOrDefault, so entities deriving from UserDefinedFieldEntityBase
 * get their extra columns filled on the way back.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Dynamic;
using System.Linq;
using System.Reflection;

using Dapper;

namespace belnetor.Extensions.Data
{
    // https://stackoverflow.com/questions/26984983/use-dapper-parameters-with-string-sql-query

    // Insert, update, delete standard funCTions

    // https://github.com/dapperlib/Dapper/blob/master/Dapper.Contrib/SqlMapperExtensions.cs
    // https://stackoverflow.com/questions/1628796/c-sharp-native-generic-methods-insert-update-and-delete-based-on-model-attribut/1628994#1628994

    public static class DapperIntegration
    {
        #region ReadWithUserFields

        /// <summary>
        /// Copies each result column whose name matches an entry in the collection into that
        /// entry's Value; columns with no matching entry are skipped, and entries with no matching
        /// column keep the value they had.
        /// </summary>
        private static void ReadUserFields(IDataReader reader, UserDefinedFieldsCollection userFields)
        {
            for(int x=0;x< reader.FieldCount;x++)
            {
                string name = reader.GetName(x);
                if (userFields.Contains(name))
                    userFields[name].Value = reader[name];
            }
        }

        public static IEnumerable<T> ReadWithUserFields<T>(this IDataReader reader, UserDefinedFieldsCollection userFields) where T : new()
        {
            // Returned lazily, so the caller must enumerate it before the reader is closed.
            if (!typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)))
                return reader.Parse<T>();

            // read user defined fields!!

            var list = new List<T>();

            // scan user defined fields from result set
            foreach (var item in reader.Parse<T>())
            {
                var udObj = item as UserDefinedFieldEntityBase;
                // The cast above cannot yield null because T was checked first; each item gets a
                // Clone() of the template collection rather than the template itself, and
                // ReadUserFields then fills it from the reader's current row, which is the row
                // this item was parsed from.
                udObj.UserDefinedFields = userFields.Clone();

                ReadUserFields(reader, udObj.UserDefinedFields);

                list.Add(item);
            }

            return list;
        }

        #endregion ReadWithUserFields

        #region QueryWithUserFields

        public static IEnumerable<T> QueryWithUserFields<T>(this IDbConnection conn, string sql, UserDefinedFieldsCollection userFields, object param = null, IDbTransaction transaction = null, bool buffered = true, int? commandTimeout = null, CommandType? commandType = null) where T : new()
        {
            // Entities with user fields always come back as a fully built list, so buffered only
            // affects the plain Dapper path at the end.
            if (typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)))

            {
                // A throwaway instance is created only to read UserDefinedFieldsClassName; when
                // the caller passes no collection, the definitions are loaded through the same
                // connection and transaction.
                var obj = new T() as UserDefinedFieldEntityBase;
                if (userFields == null)
                    userFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, transaction, obj.UserDefinedFieldsClassName);

                // The reader is disposed as soon as the list is returned, which is why the rows
                // are copied into a list instead of being yielded.
                using (IDataReader reader = conn.ExecuteReader(sql, param, transaction, commandTimeout, commandType))
                {
                    var list = new List<T>();

                    // scan user defined fields from result set
                    foreach (var item in reader.Parse<T>())
                    {
                        var udObj = item as UserDefinedFieldEntityBase;
                        udObj.UserDefinedFields = userFields.Clone();

                        ReadUserFields(reader, udObj.UserDefinedFields);

                        list.Add(item);
                    }

                    return list;
                }
            }

            return conn.Query<T>(sql, param: param, transaction: transaction, buffered: buffered, commandTimeout: commandTimeout, commandType: commandType);
        }

        public static T QueryWithUserFieldsFirstOrDefault<T>(this IDbConnection conn, string sql, object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null) where T : new()
        {
            if (typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)))
            {
                var obj = new T() as UserDefinedFieldEntityBase;
                // The field definitions are always loaded here, since no collection can be passed
                // in.
                var userFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, transaction, obj.UserDefinedFieldsClassName);

                using (IDataReader reader = conn.ExecuteReader(sql, param, transaction, commandTimeout, commandType))
                {
                    // scan user defined fields from result set
                    foreach (var item in reader.Parse<T>())
                    {
                        var udObj = item as UserDefinedFieldEntityBase;
                        udObj.UserDefinedFields = userFields.Clone();

                        ReadUserFields(reader, udObj.UserDefinedFields);

                        // Returning inside the loop stops after the first row, and leaving the
                        // using block disposes the reader before the value reaches the caller.
                        return item;
                    }

                    // An empty result set gives default(T), which is null for a class entity.
                    return default(T);
                }
            }

            return conn.QueryFirstOrDefault<T>(sql, param: param, transaction: transaction, commandTimeout: commandTimeout, commandType: commandType);
        }

        #endregion QueryWithUserFields

        #region TAN

        public static int GetTan(this IDbConnection conn, short manId, string key, int increment = 1, IDbTransaction transaction = null)
        {
            var prms = new DynamicParameters();
            prms.Add("@Mandant", manId);
            prms.Add("@Table", key);
            prms.Add("@Table", key);
            prms.Add("@Increment", increment);
            prms.Add("@Tan", dbType: DbType.Int32, direction: ParameterDirection.Output);

            conn.Execute("spSysTan", prms, transaction: transaction, commandType: CommandType.StoredProcedure);

            return prms.Get<int>("@Tan");
        }

        public static int GetTan(this IDbConnection conn, short manId, string tanProcedureName, string key, int increment = 1, IDbTransaction transaction = null)
        {
            var prms = new DynamicParameters();
            prms.Add("@Mandant", manId);
            prms.Add("@Key", key);
            prms.Add("@Increment", increment);
            prms.Add("@Tan", dbType: DbType.Int32, direction: ParameterDirection.Output);

            conn.Execute(tanProcedureName, prms, transaction: transaction, commandType: CommandType.StoredProcedure);

            return prms.Get<int>("@Tan");
        }

        #endregion TAN

        #region object insert, update, delete, ...

        /// <summary>
        /// Shared by all connections and threads for the process lifetime, with entries added and
        /// never removed. The key is "{prefix}:{type}:{operation}", e.g. "Shop:My.Ns.Order:Insert"
        /// for Insert on database Shop, so the same entity against two databases gets two entries.
        /// </summary>
        private static readonly System.Collections.Concurrent.ConcurrentDictionary<string, string> _sqlStatements = new System.Collections.Concurrent.ConcurrentDictionary<string, string>();

        /// <summary>
        /// Looks the attribute up including base classes, so an entity subclass can use its
        /// parent's table; a type without it throws NotSupportedException.
        /// </summary>
        private static SqlTableInstructionAttribute GetTableInstructionAttribute(Type T)
        {
            var tableAttr = T.GetCustomAttributes(typeof(SqlTableInstructionAttribute), true).FirstOrDefault() as SqlTableInstructionAttribute;
            if (tableAttr == null)
                throw new NotSupportedException(string.Format("'{0}' no SqlTableInstructionAttribute defined", T));

            return tableAttr;
        }

        /// <summary>
        /// Returns the public properties marked [Key] in reflection order, which becomes the order
        /// of the AND terms. The result is a deferred LINQ query, so reflection runs again on each
        /// enumeration, and a type with no key throws ArgumentNullException.
        /// </summary>
        public static IEnumerable<PropertyInfo> GetKeyProperties(Type T)
        {
            var keyProperties = T.GetProperties().Where(prop => prop.IsDefined(typeof(KeyAttribute), false));
            if (!keyProperties.Any())
                throw new System.ArgumentNullException(string.Format("Item of Type {0} has no Key defined", T));

            return keyProperties;
        }

        public static string GetTruncateStatement(string keyPraefix, Type T)
        {
            // static case
            string key = $"{keyPraefix}:{T}:Truncate";
            // Cache hit: the stored string is returned without any reflection.
            if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string statement))
                return statement;

            // Truncate and DeleteAll depend only on the table name, so they need no [Key]
            // properties.
            var tableAttr = GetTableInstructionAttribute(T);

            // build statement
            var sql = $"truncate table {tableAttr.TableName}";

            // If another thread stored the key first, TryAdd returns false and this call still
            // returns the string it built the same way.
            _sqlStatements.TryAdd(key, sql);

            return sql;
        }

        public static string GetDeleteAllStatement(string keyPreafix, Type T)
        {
            // static case
            string key = $"{keyPreafix}:{T}:DeleteAll";

            if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string statement))
                return statement;

            var tableAttr = GetTableInstructionAttribute(T);

            // build statement
            var sql = $"delete from {tableAttr.TableName}";

            _sqlStatements.TryAdd(key, sql);

            return sql;
        }

        /// <summary>
        /// The cache key uses item.GetType(), not T, so an item passed as object still resolves to
        /// its entity's statement.
        /// </summary>
        public static string GetDeleteStatement<T>(string keyPreafix, T item)
        {
            // static case
            string key = $"{keyPreafix}:{item.GetType()}:Delete";

            if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string statement))
                return statement;

            // build statement
            var tableAttr = GetTableInstructionAttribute(item.GetType());
            var keyProperties = GetKeyProperties(item.GetType());

            // Each key property becomes a named equality test joined by AND, e.g. Id and ManId
            // give "Id = @Id AND ManId = @ManId"; the property name serves as both column and
            // parameter name, so the executed item must expose those properties.
            var keyPropertyClause = string.Join(" AND ", keyProperties.Select(p => $"{p.Name} = @{p.Name}"));

            var sql = $"delete from {tableAttr.TableName} where {keyPropertyClause}";

            _sqlStatements.TryAdd(key, sql);

            return sql;
        }

        public static string GetInsertStatement<T>(string keyPreafix, T item)
        {
            // static case
            string key = $"{keyPreafix}:{item.GetType()}:Insert";

            if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string statement))
                return statement;

            // build statement
            var tableAttr = GetTableInstructionAttribute(item.GetType());

            // Column list and values come from SqlBuilder for this item; the statement is cached
            // per runtime type, so every later instance of that type reuses the first instance's
            // SQL.
            var sql = SqlBuilder.GetSqlInsertString<T>(item, tableAttr.TableName);

            _sqlStatements.TryAdd(key, sql);

            return sql;
        }

        public static string GetUpdateStatement<T>(string keyPreafix, T item)
        {
            // static case
            string key = $"{keyPreafix}:{item.GetType()}:Update";

            if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string statement))
                return statement;

            // build statement
            var tableAttr = GetTableInstructionAttribute(item.GetType());
            var keyProperties = GetKeyProperties(item.GetType());

            // Same AND-joined key clause as the delete statement, passed on to SqlBuilder.
            var keyPropertyClause = string.Join(" AND ", keyProperties.Select(p => $"{p.Name} = @{p.Name}"));

            var sql = SqlBuilder.GetSqlUpdateString<T>(item, tableAttr.TableName, keyPropertyClause);

            _sqlStatements.TryAdd(key, sql);

            return sql;
        }

        public static string GetUpsertStatement<T>(string keyPreafix, T item)
        {
            // static case
            string key = $"{keyPreafix}:{item.GetType()}:Upsert";

            if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string statement))
                return statement;

            // SQL Server batch: the UPDATE runs first and the INSERT only when it touched no rows,
            // e.g. a new key leaves @@ROWCOUNT at 0 and is inserted; building it also caches the
            // Update and Insert statements under their own keys.
            var sql = GetUpdateStatement(keyPreafix, item) + "; IF (@@ROWCOUNT = 0) begin " + GetInsertStatement(keyPreafix, item) + " end";

            _sqlStatements.TryAdd(key, sql);

            return sql;
        }

        public static string GetSqliteUpsertStatement<T>(string keyPreafix, T item)
        {
            // static case
            string key = $"{keyPreafix}:{item.GetType()}:SqliteUpsert";

            if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string statement))
                return statement;

            // build statement

            var keyProperties = GetKeyProperties(item.GetType());
            // Key columns are bracketed and comma-separated for SQLite's ON CONFLICT target, e.g.
            // "[Id], [ManId]"; SQLite requires a unique index or primary key on exactly those
            // columns for the clause to be accepted.
            var keyPropertyClause = string.Join(", ", keyProperties.Select(p => $"[{p.Name}]"));
            // SqlBuilder.UpdateSqlTemplate supplies the SET assignments applied when the insert
            // hits an existing key.
            var updateClause = SqlBuilder.UpdateSqlTemplate(item);

            var sql = GetInsertStatement(keyPreafix, item) + $" on conflict({keyPropertyClause}) do update set {updateClause}";


            _sqlStatements.TryAdd(key, sql);

            return sql;
        }

        public static string GetSelectByKeyStatement(string keyPreafix, Type T)
        {
            string key = $"{keyPreafix}:{T}:Select";

            // static case
            if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string statement))
                return statement;

            // build statement
            var tableAttr = GetTableInstructionAttribute(T);
            var keyProperties = GetKeyProperties(T);

            // get all key properties

            var keyPropertyClause = string.Join(" AND ", keyProperties.Select(p => $"{p.Name} = @{p.Name}"));

            // The WHERE uses the same @Name parameters as the key clause, so the parameters passed
            // to SelectByKey need members named after every key property.
            var sql = $"select * from {tableAttr.TableName} where {keyPropertyClause}";

            _sqlStatements.TryAdd(key, sql);

            return sql;
        }

        #region Execute

        /// <summary>
        /// Entities deriving from UserDefinedFieldEntityBase supply their parameters through
        /// GetDynamicParameters with no extras; any other item is handed to Dapper, which binds its
        /// public members to the statement's parameters by name.
        /// </summary>
        private static void Execute(IDbConnection conn, IDbTransaction trans, string statement, object item)
        {
            var userFieldsobj = item as UserDefinedFieldEntityBase;
            if (userFieldsobj != null)
            {
                conn.Execute(statement, param: userFieldsobj.GetDynamicParameters(null), transaction: trans);
            }
            else
            {
                conn.Execute(statement, item, transaction: trans);
            }
        }

        #endregion Execute

        public static void Insert<T>(this IDbConnection conn, T item, IDbTransaction trans = null)
        {
            // A List<X> binds to this overload (T = List<X>); its items go to the list overload.
            if (item is System.Collections.IEnumerable items)
            {
                // After Cast<object> the list overload runs with T = object, which still works
                // because statement lookup uses the item's runtime type.
                Insert(conn, items.Cast<object>(), trans);
                return;
            }
            Execute(conn, trans, GetInsertStatement(conn.Database, item), item);
        }

        /// <summary>
        /// items is enumerated by Any, First and the loop, so a lazy sequence is evaluated up to
        /// three times, and an empty one does nothing. The statement built from the first item is
        /// reused for all of them, so every item should share its runtime type. Each row is a
        /// separate command, so without trans a failure leaves earlier rows written.
        /// </summary>
        public static void Insert<T>(this IDbConnection conn, IEnumerable<T> items, IDbTransaction trans = null)
        {
            if (!items.Any())
                return;

            var statement = GetInsertStatement(conn.Database, items.First());
            foreach (var item in items)
                Execute(conn, trans, statement, item);
        }

        public static void Update<T>(this IDbConnection conn, T item, IDbTransaction trans = null)
        {
            Execute(conn, trans, GetUpdateStatement(conn.Database, item), item);
        }

        /// <summary>
        /// Same single-statement, row-by-row pattern as the list Insert.
        /// </summary>
        public static void Update<T>(this IDbConnection conn, IEnumerable<T> items, IDbTransaction trans = null)
        {
            if (!items.Any())
                return;

            var statement = GetUpdateStatement(conn.Database, items.First());
            foreach (var item in items)
                Execute(conn, trans, statement, item);
        }

        /// <summary>
        /// SQLite variant: the statement uses INSERT ... ON CONFLICT, which SQL Server does not
        /// accept.
        /// </summary>
        public static void UpsertSqlight<T>(this IDbConnection conn, T item, IDbTransaction trans = null)
        {
            Execute(conn, trans, GetSqliteUpsertStatement(conn.Database, item), item);
        }

        public static void UpsertSqlight<T>(this IDbConnection conn, IEnumerable<T> items, IDbTransaction trans = null)
        {
            if (!items.Any())
                return;

            var statement = GetSqliteUpsertStatement(conn.Database, items.First());
            foreach (var item in items)
                Execute(conn, trans, statement, item);
        }

        public static void Upsert<T>(this IDbConnection conn, T item, IDbTransaction trans = null)
        {
            Execute(conn, trans, GetUpsertStatement(conn.Database, item), item);
        }

        public static void Upsert<T>(this IDbConnection conn, IEnumerable<T> items, IDbTransaction trans = null)
        {
            if (!items.Any())
                return;

            var statement = GetUpsertStatement(conn.Database, items.First());
            foreach (var item in items)
                Execute(conn, trans, statement, item);
        }

        public static void Delete<T>(this IDbConnection conn, T item, IDbTransaction trans = null)
        {
            Execute(conn, trans, GetDeleteStatement(conn.Database, item), item);
        }

        public static void Delete<T>(this IDbConnection conn, IEnumerable<T> items, IDbTransaction trans = null)
        {
            if (!items.Any())
                return;

            var statement = GetDeleteStatement(conn.Database, items.First());
            foreach (var item in items)
                Execute(conn, trans, statement, item);
        }


        /// <summary>
        /// item only selects the table through its runtime type; every row of that table is
        /// removed.
        /// </summary>
        public static void DeleteAll<T>(this IDbConnection conn, T item, IDbTransaction trans = null)
        {
            Execute(conn, trans, GetDeleteAllStatement(conn.Database, item.GetType()), item);
        }

        /// <summary>
        /// Emits TRUNCATE TABLE, a SQL Server statement that SQLite does not support.
        /// </summary>
        public static void Truncate<T>(this IDbConnection conn, T item, IDbTransaction trans = null)
        {
            Execute(conn, trans, GetTruncateStatement(conn.Database, item.GetType()), item);
        }

        /// <summary>
        /// sampleItem is not read and only lets the compiler infer T; prms must carry a value for
        /// each [Key] property name.
        /// </summary>
        public static T SelectByKey<T>(this IDbConnection conn, T sampleItem, object prms, IDbTransaction trans = null) where T : new()
        {
            var statement = GetSelectByKeyStatement(conn.Database, typeof(T));

            return conn.QueryWithUserFieldsFirstOrDefault<T>(statement, prms, trans);
        }

        public static T SelectByKey<T>(this IDbConnection conn, object prms, IDbTransaction trans = null) where T : new()
        {
            var statement = GetSelectByKeyStatement(conn.Database, typeof(T));

            return conn.QueryWithUserFieldsFirstOrDefault<T>(statement, prms, trans);
        }

        public static IEnumerable<T> SelectByClause<T>(this IDbConnection conn, T sampleItem, Dictionary<string, object> prms, IDbTransaction trans, string clause = null) where T : new()
        {
            var tableAttr = GetTableInstructionAttribute(sampleItem.GetType());

            var dapperPrms = new DynamicParameters();
            foreach (var kv in prms)
                dapperPrms.Add(kv.Key, kv.Value);

            // With no clause, one equality per dictionary key is built, e.g. {"ManId": 1,
            // "Status": "A"} gives "ManId = @ManId AND Status = @Status". The keys go into the SQL
            // text as column names and only the values travel as parameters. A supplied clause is
            // used verbatim and must name the dictionary's entries as @parameters.
            if (string.IsNullOrEmpty(clause))
                clause = string.Join(" AND ", prms.Keys.Select(k => $"{k} = @{k}"));

            var sql = $"select * from {tableAttr.TableName} where {clause}";

            // Null for userFields makes QueryWithUserFields load the definitions itself.
            return conn.QueryWithUserFields<T>(sql, null, dapperPrms, trans);
        }

        /// <summary>
        /// Same as above, but the table comes from typeof(T) instead of a sample item's runtime
        /// type.
        /// </summary>
        public static IEnumerable<T> SelectByClause<T>(this IDbConnection conn, Dictionary<string, object> prms, IDbTransaction trans, string clause = null) where T : new()
        {
            var tableAttr = GetTableInstructionAttribute(typeof(T));

            var dapperPrms = new DynamicParameters();
            foreach (var kv in prms)
                dapperPrms.Add(kv.Key, kv.Value);


            if (string.IsNullOrEmpty(clause))
                clause = string.Join(" AND ", prms.Keys.Select(k => $"{k} = @{k}"));

            var sql = $"select * from {tableAttr.TableName} where {clause}";

            return conn.QueryWithUserFields<T>(sql, null, dapperPrms, trans);
        }

        /// <summary>
        /// True when the query yields at least one row; the columns are never read.
        /// </summary>
        public static bool Exists(this IDbConnection conn, string sql, object param = null, IDbTransaction trans = null, int? commandTimeout = null)
        {
            using (IDataReader reader = conn.ExecuteReader(sql, param, transaction: trans, commandTimeout: commandTimeout))
            {
                return reader.Read();
            }
        }

        /// <summary>
        /// True only when the first column of the first row is 1; table and clause are inserted
        /// into the SQL as given.
        /// </summary>
        public static bool Exists(this IDbConnection conn, string table, string clause, object param = null, IDbTransaction trans = null, int? commandTimeout = null)
        {
            var sql = $"select 1 from {table} where {clause}";

            return conn.ExecuteScalar<int>(sql, param, transaction: trans, commandTimeout: commandTimeout) == 1;
        }
        #endregion object insert, update, delete, ...
    }
}
