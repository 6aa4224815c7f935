/*
 * Probes once whether the abaPaletten and abaArtikelEAN tables exist and exposes the results as
 * two flags that other data classes read while building SQL.
 */
using System.Data;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data;

public static class DatabaseState
{
    private static bool _hasRvb;
    public static bool HasRvb => _hasRvb;

    private static bool _hasEtikettierung;
    public static bool HasEttiketierung => _hasEtikettierung;

    private static bool _initialized;
    /// <summary>
    /// Only the first call runs the probes; later calls, even on another connection, keep those
    /// results. Until Init runs, both flags read false.
    /// </summary>
    public static void Init(IDbConnection conn)
    {
        if (_initialized)
            return;

        var sql = conn.DBEngine() == DatabaseEngine.SQLite ? "SELECT 1 FROM sqlite_master WHERE type='table' AND name='abaPaletten';" : "select 1 where not OBJECT_ID('abaPaletten') is null";
        _hasRvb = conn.ExecuteScalar<int>(sql) == 1;

        sql = conn.DBEngine() == DatabaseEngine.SQLite ? "SELECT 1 FROM sqlite_master WHERE type='table' AND name='abaArtikelEAN';" : "select 1 where not OBJECT_ID('abaArtikelEAN') is null";
        _hasEtikettierung = conn.ExecuteScalar<int>(sql) == 1;
        _initialized = true;
    }
}
