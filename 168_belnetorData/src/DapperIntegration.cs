/*
 * Extends Dapper with queries that fill user-defined fields, builds cached truncate and delete
 * statements from a type's table attribute, and checks whether rows exist. For types derived from
 * UserDefinedFieldEntityBase, the field set for the class is read once. Each row is then parsed
 * into T and given its own clone of that set, and columns whose names match a field are copied
 * into it. Other types fall back to plain Dapper queries. Statements are cached in a shared
 * dictionary keyed by type and operation.
 */
using Dapper;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Data;

public static class DapperIntegration
{


    private static void ReadUserFields(IDataReader reader, UserDefinedFieldsCollection userFields)
    {
        for (int i = 0; i < reader.FieldCount; i++)
        {
            var fieldName = reader.GetName(i);
            // Only reader columns whose name is in the collection are copied; the other columns
            // are left to Parse<T>.
            if (userFields.Contains(fieldName))
            {
                userFields[fieldName].Value = reader[fieldName];
            }
        }
    }

    public static IEnumerable<T> ReadWithUserFields<T>(this IDataReader reader, UserDefinedFieldsCollection userFields) where T : UserDefinedFieldEntityBase, new()
    {
        var result = new List<T>();
        // Parse yields one T per row as the reader advances, so ReadUserFields reads the same row
        // that produced the item.
        foreach (var item in reader.Parse<T>())
        {
            var udfItem = item as UserDefinedFieldEntityBase;
            // Each item gets its own clone, so field values do not carry over between rows.
            udfItem.UserDefinedFields = userFields.Clone();
            ReadUserFields(reader, udfItem.UserDefinedFields);
            result.Add(item);
        }
        return result;
    }
    public static IEnumerable<T> QueryWithUserFields<T>(this IDbConnection conn, string sql,
        object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        where T : new()
    {
        if (typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)))
        {
            var newudfItem = new T() as UserDefinedFieldEntityBase;
            // The new T is made only to read its UserDefinedFieldsClassName, which selects the
            // field set.
            var userFields = UserDefinedFieldsProvider.Get(conn, transaction:transaction, newudfItem.UserDefinedFieldsClassName);
            using var reader = conn.ExecuteReader(sql, param, transaction, commandTimeout, commandType);
            // Rows are collected before returning because the reader is disposed when the method
            // exits.
            var result = new List<T>();
            
            foreach (var item in reader.Parse<T>())
            {
                var udfItem = item as UserDefinedFieldEntityBase;
                udfItem.UserDefinedFields = userFields.Clone();
                ReadUserFields(reader, udfItem.UserDefinedFields);
                result.Add(item);
            }
            return result;
        }
        else
        {
            return conn.Query<T>(sql, param, transaction, true, commandTimeout, commandType);
        }
    }


    public static T QueryWithUserFieldsFirstOrDefault<T>(this IDbConnection conn, string sql,
        object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        where T : new()
    {
        if (typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)))
        {
            var newudfItem = new T() as UserDefinedFieldEntityBase;
            var userFields = UserDefinedFieldsProvider.Get(conn, transaction:transaction, newudfItem.UserDefinedFieldsClassName);
            using var reader = conn.ExecuteReader(sql, param, transaction, commandTimeout, commandType);
            foreach (var item in reader.Parse<T>())
            {
                var udfItem = item as UserDefinedFieldEntityBase;
                udfItem.UserDefinedFields = userFields.Clone();
                ReadUserFields(reader, udfItem.UserDefinedFields);
                // Only the first row is mapped, and the rest are dropped when the reader is
                // disposed. An empty result gives default, which is null for reference types.
                return item;
            }
            return default;
        }
        else
        {
            return conn.QueryFirstOrDefault<T>(sql, param, transaction, commandTimeout, commandType);
        }
    }


    private static SqlTableInstructionAttribute GetTableInstructionAttribute(Type T) {
        // Inherited attributes count, so a subclass can take its table from a base class.
        SqlTableInstructionAttribute result = T.GetCustomAttributes(typeof(SqlTableInstructionAttribute), true).FirstOrDefault() as SqlTableInstructionAttribute;
        if (result == null)
        {
            throw new NotSupportedException($"'{T}' no SqlTableInstructionAttribute defined");
        }

        return result;
    }


    public static IEnumerable<System.Reflection.PropertyInfo> GetKeyProperties(Type T)
    {
        IEnumerable<System.Reflection.PropertyInfo> keyProperties = T.GetProperties()
            .Where(prop => prop.IsDefined(typeof(KeyAttribute), false));
        if (!keyProperties.Any())
        {
            // A type with no KeyAttribute property throws, so callers never receive an empty set.
            throw new ArgumentNullException($"Item of Type {T} has no Key defined");
        }
        return keyProperties;
    }


    private static readonly ConcurrentDictionary<string, string> _sqlStatements = new ConcurrentDictionary<string, string>();

    public static string GetTruncateStatement(Type T)
    {

        // The key uses the type's full name, so a type Foo gives "belnetor.Data.Foo:Truncate".
        var key = $"{T}:Truncate";

        // On a miss, the statement is built and TryAdd keeps whichever value was stored first; for
        // a given type the text is the same either way.
        if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string stored))
        {
            return stored;
        }

        var sqlInstructions = GetTableInstructionAttribute(T);

        var result = "truncate table " + sqlInstructions.TableName;

        _sqlStatements.TryAdd(key, result);

        return result;

    }

    public static string GetDeleteAllStatement(Type T)
    {

        var key = $"{T}:DeleteAll";

        if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string stored))
        {
            return stored;
        }

        var sqlInstructions = GetTableInstructionAttribute(T);

        var result = "delete from " + sqlInstructions.TableName;

        _sqlStatements.TryAdd(key, result);

        return result;

    }

    public static bool Exists(this IDbConnection conn, string sql, object param = null, IDbTransaction trans = null, int? commandTimeout = null)
    {
        using var reader = conn.ExecuteReader(sql, param, trans, commandTimeout);
        // Returns true when the query yields at least one row; only the first row is read.
        return reader.Read();
    }

    public static bool Exists(this IDbConnection conn, string table, string clause, object param = null, IDbTransaction trans = null, int? commandTimeout = null)
    {
        // The table and clause are joined into the SQL text as given, and only param values are
        // bound. A matching row makes the first column 1.
        var sql = "select 1 from " + table + " where " + clause;
        return conn.ExecuteScalar<int>(sql, param, trans, commandTimeout) == 1;
    }


}
