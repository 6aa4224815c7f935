/*
 * Stores a user's favourite Belegarten per Mandant, UserName and Typ in
 * abaMdeBelegartenUserFavoriten. Save gives new favourites the next SortierIndex and then inserts
 * them, reading back the generated ID, or updates rows that already have an ID. Get returns one
 * user's favourites of one type in SortierIndex order, Exists checks for a given Kennzeichen in
 * that scope, and Delete removes a single row by ID.
 */
using belnetor.Data;
using Dapper;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data;

public class BelegartenUserFavoritenData
{
    public const string TableFavoriten = "abaMdeBelegartenUserFavoriten";

    /// <summary>
    /// Key condition used by Delete.
    /// </summary>
    private const string _clauseKey = "ID = @ID";

    /// <summary>
    /// Scope of one user's list of one type, shared by the max-SortierIndex lookup in Save and by
    /// Get.
    /// </summary>
    private const string _clause = "Mandant = @Mandant and UserName = @UserName and Typ = @Typ";

    public static void Save(IDbConnection conn, IDbTransaction trans, BelegartenUserFavoritenItem item)
    {
        // A SortierIndex of 0 (or none) means "append". The new favourite gets the current maximum plus one,
        // so on an empty list the scalar reads 0 and the first entry gets 1.
        if (item.SortierIndex.GetValueOrDefault() == 0)
        {
            var sql = $"select max(SortierIndex) as sortIndex from {TableFavoriten} where {_clause}";
            var sortind = conn.ExecuteScalar<short>(sql, new { item.Mandant, item.UserName, item.Typ }, trans);
            item.SortierIndex = (short)(sortind + 1);
        }

        // An ID of 0 marks a new row to insert; any other ID updates the existing row.
        if (item.ID == 0)
        {
            var insert = conn.GetInsertStatement<BelegartenUserFavoritenItem>(trans);
            // On SQL Server scope_identity is selected in the same command, so ExecuteScalar
            // returns the new row's ID.
            if (conn.DBEngine() == DatabaseEngine.MSSQL)
                insert += "; SELECT CAST(scope_identity() AS int)";

            item.ID = conn.ExecuteScalar<int>(insert, item, trans);
        }
        else
        {
            conn.Update(trans, item);
        }
    }

    public static bool Exists(IDbConnection conn, IDbTransaction trans, IEnumerable<BelegartenUserFavoritenItem> item)
    {
        // A match requires the same Mandant, UserName, Typ and Kennzeichen.
        var sql = $"select * from {TableFavoriten} where Mandant = @Mandant and UserName = @UserName and Typ = @Typ and Kennzeichen = @Kennzeichen";
        return conn.Exists(sql, item, trans);
    }

    public static IEnumerable<BelegartenUserFavoritenItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string userName, FavoritTyp typ)
    {
        var sql = $"select * from {TableFavoriten} where {_clause} order by SortierIndex";
        return conn.Query<BelegartenUserFavoritenItem>(sql, new { Mandant = manId, UserName = userName, Typ = typ }, trans);
    }

    public static void Delete(IDbConnection conn, IDbTransaction trans, BelegartenUserFavoritenItem item)
    {
        // Only the ID is used, so the other fields of item need not be filled.
        var sql = $"delete from {TableFavoriten} where {_clauseKey}";
        conn.Execute(sql, new { ID = item.ID }, trans);
    }
}
