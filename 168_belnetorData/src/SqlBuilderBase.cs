using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;

namespace belnetor.Data;

/// <summary>
/// The default Properties methods skip properties marked SqlIgnore and any name listed in
/// ignoreProperties, which is matched against the lower-cased property name.
/// </summary>
public interface ISqlBuilder
{
    string GetSqlInsertString<T>(IDbConnection conn, IDbTransaction trans) where T : new();
    string GetSqlInsertString<T>(IDbConnection conn, IDbTransaction trans, string[] appProperties, string[] ignoreProperties) where T : new();
    string GetSqlUpdateString<T>(IDbConnection conn, IDbTransaction trans) where T : new();
    string GetSqlUpdateString<T>(IDbConnection conn, IDbTransaction trans,  string[] addProperties, string[] ignoreProperties) where T : new();

#if !NETSTANDARD2_0
    // default interface members need a newer runtime than netstandard2.0
    PropertyInfo[] Properties<T>() { return Properties<T>(Array.Empty<string>()); }

    PropertyInfo[] Properties<T>(string[] ignoreProperties)
    {
        // Properties are sorted by name so that generated column lists stay in the same order from
        // one call to the next.
        return typeof(T).GetProperties().Where(f => !Attribute.IsDefined(f, typeof(SqlIgnorePropertyAttribute)) && !ignoreProperties.Contains(f.Name.ToLower()))
            .OrderBy(p => p.Name).ToArray()
            ;
    }
#endif
}

public abstract class SqlBuilderBase
{

    private readonly ConcurrentDictionary<string, string> _sqlStatements = new();

    public const string OperationInsert = "insert";
    public const string OperationUpdate = "update";
    public const string OperationUpsert = "upsert";
    public const string OperationSelect = "select";
    /// <summary>
    /// The database name is part of the cache key, so each database gets its own statement for the
    /// same type.
    /// </summary>
    private static string GetCacheKey<T>(IDbConnection conn, string operation)
    {
        return $"{conn.Database}:{typeof(T)}:{operation}";
    }
    /// <summary>
    /// Returns null on a cache miss, so callers must build the statement and then store it.
    /// </summary>
    protected string GetCachedStatement<T>(IDbConnection conn, string operation)
    {
        var key = GetCacheKey<T>(conn, operation);
        if (_sqlStatements.ContainsKey(key) && _sqlStatements.TryGetValue(key, out string stored))
        {
            return stored;
        }
        return null;
    }

    /// <summary>
    /// The first stored statement wins; later calls for the same key leave it unchanged.
    /// </summary>
    protected void SetCachedStatement<T>(IDbConnection conn, string operation, string statement)
    {
        string key = GetCacheKey<T>(conn, operation);
        if (_sqlStatements.ContainsKey(key))
        {
            return;
        }
        _sqlStatements.TryAdd(key, statement);
    }


    protected static PropertyInfo[] Properties<T>()
    {
        return typeof(T).GetProperties().Where(f => !Attribute.IsDefined(f, typeof(SqlIgnorePropertyAttribute)))
            .OrderBy(p => p.Name).ToArray()
            ;
    }

    /// <summary>
    /// Column names are the entity's properties followed by its user-defined fields; the field set
    /// comes from the database on every call.
    /// </summary>
    protected static List<string> Properties<T>(IDbConnection conn, IDbTransaction trans) where T : new()
    {
        var result = Properties<T>().Select(f => f.Name).ToList();

        var userFields = UserDefinedFieldsProvider.Get<T>(conn, trans);
        if (userFields != null)
        {
            result.AddRange(userFields.Select(f => f.Field));
        }

        return result;
    }



    protected static List<string> PrimaryKeyPropertis<T>()
    {
        IEnumerable<PropertyInfo> keyProperties = typeof(T).GetProperties()
            .Where(prop => prop.IsDefined(typeof(KeyAttribute), false));
        if (!keyProperties.Any())
        {
            throw new ArgumentNullException($"Item of Type {typeof(T)} has no Key defined");
        }
        return keyProperties.Select(f => f.Name).ToList();
    }


    protected static SqlTableInstructionAttribute GetTableInstructionAttribute(Type T)
    {
        SqlTableInstructionAttribute result = T.GetCustomAttributes(typeof(SqlTableInstructionAttribute), true).FirstOrDefault() as SqlTableInstructionAttribute;
        if (result == null)
        {
            throw new NotSupportedException($"'{T}' no SqlTableInstructionAttribute defined");
        }

        return result;
    }


    protected static IEnumerable<System.Reflection.PropertyInfo> GetKeyProperties(Type T)
    {
        IEnumerable<System.Reflection.PropertyInfo> keyProperties = T.GetProperties()
            .Where(prop => prop.IsDefined(typeof(KeyAttribute), false));
        if (!keyProperties.Any())
        {
            throw new ArgumentNullException($"Item of Type {T} has no Key defined");
        }
        return keyProperties;
    }
}
