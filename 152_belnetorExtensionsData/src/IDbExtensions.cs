/*
 * Guesses the engine from the connection's runtime type: only SqliteConnection maps to Sqlite, and
 * every other connection, whatever its provider, is reported as SqlServer.
 */
using System.Data;
using Microsoft.Data.Sqlite;

namespace belnetor.Extensions.Data
{

    public static class IDbExtensions
    {
        // https://stackoverflow.com/questions/6944531/how-to-determine-database-provider?rq=1

        public static DatabaseEngine DBEngine(this IDbConnection cnn)
        {
            if (cnn is SqliteConnection)
                return DatabaseEngine.Sqlite;
            else
                return DatabaseEngine.SqlServer;
        }
    }
}
