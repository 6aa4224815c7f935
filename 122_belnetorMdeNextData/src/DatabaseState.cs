/*
 * Checks whether the tables abaPaletten and abaArtikelEAN exist and keeps the answers as the
 * HasRvb and HasEttiketierung flags that the data classes use to shape their SQL.
 */
using belnetor.Extensions.Data;
using Dapper;
using System.Data;

namespace belnetor.Mde.Next.Data
{
    public static class DatabaseState
    {
        private static bool _hasRvb;
        private static bool _hasEtikettierung;
        private static bool _initialized;
        public static bool HasRvb => _hasRvb;
        public static bool HasEttiketierung => _hasEtikettierung;

        public static void Init(IDbConnection conn)
        {
            // Only the first call queries; later calls keep the first answers, even when they pass
            // another connection.
            if (_initialized)
                return;
            string sql = conn.DBEngine() == DatabaseEngine.SQLite ? "SELECT 1 FROM sqlite_master WHERE type='table' AND name='abaPaletten';" : "select 1 where not OBJECT_ID('abaPaletten') is null";
            // A missing table gives no row, which ExecuteScalar<int> returns as 0, so the flag is
            // false.
            _hasRvb = conn.ExecuteScalar<int>(sql) == 1;
            sql = conn.DBEngine() == DatabaseEngine.SQLite ? "SELECT 1 FROM sqlite_master WHERE type='table' AND name='abaArtikelEAN';" : "select 1 where not OBJECT_ID('abaArtikelEAN') is null";
            _hasEtikettierung = conn.ExecuteScalar<int>(sql) == 1;
            _initialized = true;
        }
    }
}
