using System.Data;
using Dapper;

namespace belnetor.Shared.Data.Data
{
    /// <summary>
    /// Checks which tables and columns the connected database holds (they differ by ERP version and
    /// installed modules).
    /// </summary>
    public static class DataSchemaHelper
    {
        public static bool ObjectExists(IDbConnection conn, IDbTransaction trans, string name)
        {
            return conn.ExecuteScalar<int>("SELECT CASE WHEN OBJECT_ID(@name) IS NULL THEN 0 ELSE 1 END", new { name }, trans) == 1;
        }

        public static bool ColumnExists(this IDbConnection conn, IDbTransaction trans, string table, string column)
        {
            return conn.ExecuteScalar<int>("SELECT CASE WHEN COL_LENGTH(@table, @column) IS NULL THEN 0 ELSE 1 END", new { table, column }, trans) == 1;
        }

        /// <summary>The extended framework contracts (036, abaRahmenvertragKtoDetails) are installed (074).</summary>
        public static bool ErwRahmenvertraegeExists(IDbConnection conn, IDbTransaction trans)
        {
            return ObjectExists(conn, trans, "abaRahmenvertragKtoDetails");
        }

        /// <summary>Batches carry the variant (AuspraegungId) in ERP versions with article variants.</summary>
        public static bool AuspraegungIdExists(this IDbConnection conn, IDbTransaction trans)
        {
            return ColumnExists(conn, trans, "ELBELORChargen", "AuspraegungId");
        }
    }
}
