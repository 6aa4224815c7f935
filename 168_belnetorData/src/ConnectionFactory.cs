/*
 * Builds ADO.NET connections from a DataConnection: either a SQLite file in a given folder, or a
 * SQL Server connection built from server, database, user and password. GetDbConnection picks the
 * connection class and asks ConnectionString for the matching string. For SQLite, that string
 * comes from GetDatabaseFullFilePath. Any other engine throws.
 */
using Microsoft.Data.Sqlite;
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;

namespace belnetor.Data;

public static class ConnectionFactory
{

    private static string GetDatabaseFullFilePath(DataConnection dataConn, DatabaseEngine engine, string path)
    {
        if (engine == DatabaseEngine.Sqlite)
        {
            // The extension is added after Combine, so folder "data" and name "main" give
            // "data/main.db" on Unix.
            return Path.Combine(path, dataConn.Name) + ".db";
        }
        throw new NotImplementedException();
    }

    private static string ConnectionString(DataConnection dataConn, DatabaseEngine engine, string path = null)
    {
        if (engine == DatabaseEngine.Sqlite)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                throw new ArgumentNullException(nameof(path));
            }

            return "Data Source=" + GetDatabaseFullFilePath(dataConn, engine, path);
        }
        else if (engine == DatabaseEngine.SqlServer)
        {
            // Null fields become empty strings, so a missing user or password is left blank
            // instead of failing here.
            return new SqlConnectionStringBuilder { DataSource = dataConn.Server ?? "", InitialCatalog = dataConn.Database ?? "", UserID = dataConn.User ?? "", Password = dataConn.Password ?? "" }.ConnectionString;
        }
        throw new NotImplementedException();
    }



    public static IDbConnection GetDbConnection(DataConnection dataConn, DatabaseEngine engine, string path = null)
    {
        if (engine == DatabaseEngine.Sqlite)
        {
            return new SqliteConnection(ConnectionString(dataConn, engine, path));
        }
        else if (engine == DatabaseEngine.SqlServer)
        {
            return new SqlConnection(ConnectionString(dataConn, engine));
        }
        throw new NotSupportedException();
    }

}
