/*
 * Reports SQLite for a SqliteConnection and SQL Server for any other connection type.
 */
using Microsoft.Data.Sqlite;
using System.Data;
    
namespace belnetor.Data
{
    public static class IDbExtensions
    {
        public static DatabaseEngine DBEngine(this IDbConnection cnn)
        {
            return (cnn is SqliteConnection) ? DatabaseEngine.Sqlite : DatabaseEngine.SqlServer;
        }
    }
}
