/*
 * Extends IDbConnection with insert, update and select helpers for entity types. Each helper asks
 * TSqlStatementsGenerator for the statement when the connection's engine is SQL Server, and throws
 * NotSupportedException otherwise. Inserts and updates run through Execute once per item. Selects
 * run through the user-field query methods. Select and SelectFirstOrDefault can append a raw where
 * clause, with its values passed in prm.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Data;

public static class IDbConnectionExtensions
{
    public static string GetInsertStatement<T>(this IDbConnection conn, IDbTransaction trans) where T : new()
    {
        string result = null;
        // A null statement from the generator ends in the same NotSupportedException as an
        // unsupported engine.
        if (conn.DBEngine() == DatabaseEngine.SqlServer)
        {
            result = new TSqlStatementsGenerator().GetSqlInsertString<T>(conn, trans);
        }
        if (result == null)
        {
            throw new NotSupportedException("DBEngine");
        }
        return result;
    }

    private static string GetUpdateStatement<T>(IDbConnection conn, IDbTransaction trans) where T : new()
    {
        string result = null;
        if (conn.DBEngine() == DatabaseEngine.SqlServer)
        {
            result = new TSqlStatementsGenerator().GetSqlUpdateString<T>(conn, trans);
        }
        if (result == null)
        {
            throw new NotSupportedException("DBEngine");
        }
        return result;
    }

    private static string GetSelectStatement<T>(IDbConnection conn, IDbTransaction trans) where T : new()
    {
        string result = null;
        if (conn.DBEngine() == DatabaseEngine.SqlServer)
        {
            result = new TSqlStatementsGenerator().GetSqlSelectString<T>(conn, trans);
        }
        if (result == null)
        {
            throw new NotSupportedException("DBEngine");
        }
        return result;
    }


    public static void Insert<T>(this IDbConnection conn, IDbTransaction trans, T item) where T : new()
    {
        var statement = GetInsertStatement<T>(conn, trans);
        Execute(conn, trans, statement, item);
    }

    public static void Insert<T>(this IDbConnection conn, IDbTransaction trans, IEnumerable<T> items) where T : new()
    {
        // The statement is built once and reused for every item.
        var statement = GetInsertStatement<T>(conn, trans);
        // Each item runs as its own command on the given transaction. An error other than a
        // swallowed primary key error stops the loop, and earlier rows stay unless the caller
        // rolls back.
        foreach (var item in items)
        {
            Execute(conn, trans, statement, item);
        }
    }


    /// <summary>
    /// A list binds here rather than to the single-item Insert (whose T would be the list type).
    /// </summary>
    public static void Insert<T>(this IDbConnection conn, IDbTransaction trans, List<T> items) where T : new()
    {
        // The cast sends the list to the IEnumerable overload, so each element is inserted.
        Insert(conn, trans, (IEnumerable<T>)items);
    }

    public static void Update<T>(this IDbConnection conn, IDbTransaction trans, T item) where T : new()
    {
        var statement = GetUpdateStatement<T>(conn, trans);
        Execute(conn, trans, statement, item);
    }

    public static void Update<T>(this IDbConnection conn, IDbTransaction trans, IEnumerable<T> items) where T : new()
    {
        var statement = GetUpdateStatement<T>(conn, trans);
        foreach (var item in items)
        {
            Execute(conn, trans, statement, item);
        }
    }

    public static T SelectFirstOrDefault<T>(this IDbConnection conn, IDbTransaction trans,
        string clause = null, object prm = null) where T : new()
    {
        var statement = GetSelectStatement<T>(conn, trans);
        // The clause is appended as raw SQL after " where ", and whitespace-only clauses are
        // ignored. For example, clause "Id = @Id" with prm new { Id = 3 } selects the row whose Id
        // is 3.
        statement = String.IsNullOrWhiteSpace(clause) ? statement : (statement + " where " + clause);
        return conn.QueryWithUserFieldsFirstOrDefault<T>(statement, prm, trans);
    }


    public static IEnumerable<T> Select<T>(this IDbConnection conn, IDbTransaction trans,
        string clause = null, object prm = null) where T : new()
    {
        var statement = GetSelectStatement<T>(conn, trans);
        statement = String.IsNullOrWhiteSpace(clause) ? statement : (statement + " where " + clause);
        return conn.QueryWithUserFields<T>(statement, prm, trans);
    }





    /// <summary>
    /// Null items are skipped. Entities with user-defined fields are bound through their dynamic
    /// parameters; the fields registered for their class that they do not hold are NULL, as the
    /// statements name them all.
    /// </summary>
    private static void Execute(IDbConnection conn, IDbTransaction trans, string statement, object item)
    {
        try
        {
            if (conn == null) { throw new ArgumentNullException(nameof(conn)); }
            if (statement == null) { throw new ArgumentNullException(nameof(statement)); }
            if (item == null) { return; }
            if (item is UserDefinedFieldEntityBase dapperAbaObjectBase)
            {
                // UserDefinedFieldsProvider is queried for every item, so a list insert reads the
                // field set once per element.
                conn.Execute(statement, dapperAbaObjectBase.GetDynamicParameters(UserDefinedFieldsProvider.Get(conn, trans, dapperAbaObjectBase.UserDefinedFieldsClassName).ToDictionary(f => f.Field, f => (object)null)), trans);
            }
            else
            {
                conn.Execute(statement, item, trans);
            }
        }
        catch (System.Exception e)
        {
            // Exceptions whose message contains "PRIMARY KEY", such as a duplicate key on insert,
            // are swallowed, so that item is skipped silently. The argument checks above throw
            // inside the try, but their messages differ, so they are rethrown.
            if (!e.Message.Contains("PRIMARY KEY"))
            {
                throw;
            }
        }
    }



}
