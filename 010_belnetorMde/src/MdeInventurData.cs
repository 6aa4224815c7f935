/*
 * Reads and maintains rows of abaMdeIVLagerplaetze, each linking a Zaehlliste of a Mandant to a
 * PlatzID for a Jahr. Get, Delete and RefreshInventurLagerplaetze act on all rows of one list via
 * _clause. Save targets a single row through the four-column _clauseFullKey.
 * DeleteNotExistingInventur drops rows whose list has no counterpart in KHKIVBelege. Every method
 * runs in the caller's transaction, so several calls can commit or roll back together.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Data;
using Dapper;
using belnetor.Shared;
using belnetor.Shared.Data;


namespace belnetor.Mde
{
    public static class MdeInventurData
    {
        /// <summary>
        /// _clause selects all rows of one list. _clauseFullKey narrows this to a single row by
        /// adding Jahr and PlatzID.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and ZaehllisteId = @zaehllisteId";
        private const string _clauseFullKey = "Mandant = @Mandant and ZaehllisteId = @zaehllisteId and Jahr = @Jahr and PlatzID = @PlatzID";


        /// <summary>
        /// Returns an empty sequence when the list has no places. The readuncommitted hint may
        /// include rows from uncommitted transactions.
        /// </summary>
        public static IEnumerable<T> Get<T>(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId)
            where T : MdeInventurItem
        {
            var sb = @"select * from abaMdeIVLagerplaetze with (readuncommitted) where " + _clause;
            var items = conn.Query<T>(sb, new { Mandant = manId, zaehllisteId = zaehllisteId }, trans);

            return items;
        }

        /// <summary>
        /// Builds an upsert keyed on Mandant, ZaehllisteId, Jahr and PlatzID, so saving the same
        /// place twice targets one row.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeInventurItem item)
        {
            var sql = SqlBuilder.GetSqlUpsertString<MdeInventurItem>(conn, trans, "abaMdeIVLagerplaetze", _clauseFullKey, null, null, useTransaction: true);

            conn.Execute(sql, item, trans);
        }

        /// <summary>
        /// Moves all places from zaehllisteId to zaehllisteIdDestination. The destination's rows
        /// are deleted first so the moved rows replace them instead of mixing with them. Example:
        /// for lists 5 and 7, rows of 7 are deleted and rows of 5 renumbered to 7, leaving list 5
        /// empty. Passing the same id twice empties that list.
        /// </summary>
        public static void RefreshInventurLagerplaetze(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId, int zaehllisteIdDestination)
        {
            Delete(conn, trans, manId, zaehllisteIdDestination);

            var sql = @"update abaMdeIVLagerplaetze set ZaehllisteId = @zaehllisteIdDestination where " + _clause;

            conn.Execute(sql, new
            {
                Mandant = manId,
                zaehllisteId = zaehllisteId,
                zaehllisteIdDestination = zaehllisteIdDestination
            }, trans);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId)
        {
            var sql = @"delete from abaMdeIVLagerplaetze where " + _clause;

            conn.Execute(sql, new
            {
                Mandant = manId,
                zaehllisteId = zaehllisteId
            }, trans);
        }

        /// <summary>
        /// The correlated subquery keeps a row only while KHKIVBelege holds a row with the same
        /// Mandant and ZaehllisteId. The delete is limited to the given Mandant.
        /// </summary>
        public static void DeleteNotExistingInventur(IDbConnection conn, IDbTransaction trans, short manId)
        {
            string clauseCheckInventur = @"exists 
                (select 1 from KHKIVBelege ib with (readuncommitted) where ib.Mandant = abaMdeIVLagerplaetze.Mandant
                 and ib.ZaehllisteId = abaMdeIVLagerplaetze.ZaehllisteId)";
                
            var sql = @"delete from abaMdeIVLagerplaetze where Mandant = @Mandant and not " + clauseCheckInventur;

            conn.Execute(sql, new
            {
                Mandant = manId
            }, trans);
        }

    }

    /// <summary>
    /// Row of abaMdeIVLagerplaetze. Mandant, ZaehllisteID, Jahr and PlatzID form the key Save
    /// matches on, and Zaehlliste is carried along.
    /// </summary>
    public class MdeInventurItem
    {
        public short Mandant { get; set; }
        public Int32 ZaehllisteID { get; set; }
        public Int16 Jahr { get; set; }

        public Int32 PlatzID { get; set; }

        public string Zaehlliste { get; set; }
    }

}
