/*
 * Forwards column and object existence checks to the shared DataSchemaHelper with the same
 * connection, transaction and names; only ObjectExists is an extension method on IDbConnection.
 */
using System.Data;

namespace belnetor.Sage100.Integration.Data
{
    public static class DataSchemaHelper
    {
        public static bool ColumnExists(IDbConnection conn, IDbTransaction trans, string table, string column)
        {
            return Shared.Data.Data.DataSchemaHelper.ColumnExists(conn, trans, table, column);
        }

        public static bool ObjectExists(this IDbConnection conn, IDbTransaction trans, string table)
        {
            return Shared.Data.Data.DataSchemaHelper.ObjectExists(conn, trans, table);
        }
    }
}
