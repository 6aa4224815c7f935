/*
 * Get reads a header and then its lines by Mandant and Stapelkennung. Save writes the header and
 * then each line in Positionen, while Delete removes the lines first and then the header. Lines
 * missing from Positionen are therefore neither written nor deleted.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Disposition.Dispostapel
{
    /// <summary>
    /// Reads and writes planning batches (ELBELORDispostapel) and their lines
    /// (ELBELORDispostapelPositionen), always scoped by Mandant and always inside the caller's
    /// transaction.
    /// </summary>
    public static class DispostapelData
    {

        public static DispostapelItem Get(IDbConnection conn, IDbTransaction trans, short manId, string stapelkennung)
        {
            var sql = @"select * from ELBELORDispostapel where Mandant = @Mandant and Stapelkennung = @stapelkennung";

            var result = conn.QueryWithUserFieldsFirstOrDefault<DispostapelItem>(sql, new { Mandant = manId, stapelkennung = stapelkennung }, trans);

            // When no header matches, result is null and is returned without lines.
            if (result == null)
                return null;
            result.Positionen.AddRange(GetPosList(conn, trans, manId, stapelkennung));

            return result;
        }

        /// <summary>
        /// No order is requested, so lines come back in whatever order the database returns.
        /// </summary>
        private static IEnumerable<DispostapelPositionItem> GetPosList(IDbConnection conn, IDbTransaction trans, short manId, string stapelkennung)
        {
            var sql = @"select * from ELBELORDispostapelPositionen where Mandant = @Mandant and Stapelkennung = @stapelkennung";

            var result = conn.QueryWithUserFields<DispostapelPositionItem>(sql, new { Mandant = manId, stapelkennung = stapelkennung }, trans);

            return result;
        }
        public static void Save(IDbConnection conn, IDbTransaction trans, DispostapelItem item)
        {
            var sql = conn.GetSqlUpdateString<DispostapelItem>(trans, "ELBELORDispostapel", "Mandant = @Mandant and Stapelkennung = @stapelkennung ");
            // A command timeout of 0 lets the statement run without a time limit, and the same
            // holds for every write here.
            conn.Execute(sql, item, trans, 0);
            // Each line is updated on its own by Mandant and ID.
            item.Positionen.ForEach(p => SavePosition(conn, trans, p));
        }

        public static void SavePosition(IDbConnection conn, IDbTransaction trans, DispostapelPositionItem item)
        {
            var sql = conn.GetSqlUpdateString<DispostapelPositionItem>(trans, "ELBELORDispostapelPositionen", "Mandant = @Mandant and ID = @id ");
            conn.Execute(sql, item, trans, 0);
        }
        public static void Delete(IDbConnection conn, IDbTransaction trans, DispostapelItem item)
        {
            // Lines go first so that the not-exists check below sees them gone. A line with Menge
            // 0 or less survives DeletePosition yet does not block the header. With lines of Menge
            // 5 and 0, the first line and the header are deleted and the second line stays.
            item.Positionen.ForEach(p => DeletePosition(conn, trans, p));
            var sql = @"delete from ELBELORDispostapel where Mandant = @Mandant and Stapelkennung = @stapelkennung 
                    and not exists(select 1 from ELBELORDispostapelPositionen 
                    where ELBELORDispostapelPositionen.Mandant = ELBELORDispostapel.Mandant 
                    and ELBELORDispostapelPositionen.Stapelkennung = ELBELORDispostapel.Stapelkennung 
                    and ELBELORDispostapelPositionen.Menge > 0)";
            conn.Execute(sql, new { Mandant = item.Mandant, stapelkennung = item.Stapelkennung }, trans, 0);
        }
        public static void DeletePosition(IDbConnection conn, IDbTransaction trans, DispostapelPositionItem item)
        {
            // Lines with Menge 0 or less match nothing here and stay, with no error raised.
            var sql = @"delete from ELBELORDispostapelPositionen where Mandant = @Mandant and ID = @id and Menge > 0";
            conn.Execute(sql, new { Mandant = item.Mandant, id = item.ID }, trans, 0);
        }
    }
}
