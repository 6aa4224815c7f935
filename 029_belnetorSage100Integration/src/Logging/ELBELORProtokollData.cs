/*
 * Insert fills in the current connection id when ConnID is 0 and stores the generated ID back on
 * the item. Delete removes the rows of one connection and ProtokollTyp, optionally narrowed by an
 * extra SQL condition.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using Dapper;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Integration.Logging
{
    /// <summary>
    /// Writes and removes rows of tELBELORProtokoll through the company's main database connection.
    /// </summary>
    public static class ELBELORProtokollData
    {
        /// <summary>
        /// Built once; ID carries SqlIgnoreProperty and is left out of the insert, and
        /// SCOPE_IDENTITY returns the new ID.
        /// </summary>
        private static readonly string _insertStatement = SqlBuilder.GetSqlInsertString(new ELBELORProtokollItem(), "tELBELORProtokoll") + "; select SCOPE_IDENTITY();";

        public static void Insert(Mandant man, ELBELORProtokollItem item)
        {
            if (item.ConnID == 0)
                item.ConnID = man.MultiUserServiceMain.ConnectionId;

            item.ID = man.MainDevice.ExecuteScalar<Int32>(_insertStatement, item);
        }

        public static void Delete(Mandant man, Int32 connId, Int32 protokollTyp, String clause = "")
        {
            var sql = "delete from tELBELORProtokoll where ConnID = @connId and ProtokollTyp = @protokollTyp";
            if (!string.IsNullOrWhiteSpace(clause))
                sql += " AND " + clause;

            man.MainDevice.Execute(sql, new { connId = connId, protokollTyp = protokollTyp });
        }
    }
}
