/*
 * Stores and reads print jobs for batch or serial number labels in one table, using Dapper on a
 * connection and transaction passed in by the caller. The select, insert and update SQL is built
 * once from a blank ChargeSerienNrDruckItem and kept in static fields. Save picks Insert or Update
 * by whether the item's ID is still 0, and Insert writes the new identity back into the item. Open
 * jobs are rows with IstGedruckt = 0, and DruckJobBeenden takes a job out of that set.
 */
using System;
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO
{
    public static class ChargeSerienNrDruckData
    {
        public const string TableDruckChargenSerienNr = "abaDruckChargenSerienNr";
        private const string Clause = "ID = @ID";
        private const string ClauseNichtGedruckt = "Mandant = @MandantId AND IstGedruckt = 0";
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new ChargeSerienNrDruckItem(), TableDruckChargenSerienNr, null, "ID");
        private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ChargeSerienNrDruckItem(), TableDruckChargenSerienNr, Clause);
        private static readonly string SelectStatementNichtGedruckt = SqlBuilder.GetSqlSelectString(new ChargeSerienNrDruckItem(), TableDruckChargenSerienNr, ClauseNichtGedruckt);
        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new ChargeSerienNrDruckItem(), TableDruckChargenSerienNr, Clause, "ID");
        private static readonly string DeleteStatement = $"DELETE FROM {TableDruckChargenSerienNr} WHERE ID = @ID";

        public static void DruckJobBeenden(IDbConnection conn, IDbTransaction tran, int id)
        {
            // Writing -1 makes IstGedruckt nonzero, so the row no longer matches
            // ClauseNichtGedruckt and drops out of GetListNichtGedruckt.
            var sql = $"UPDATE {TableDruckChargenSerienNr} SET IstGedruckt = -1 WHERE ID = @ID";
            var param = new { ID = id };
            conn.Execute(sql, param, tran);
        }

        public static ChargeSerienNrDruckItem Get(IDbConnection conn, IDbTransaction tran, int id)
        {
            var param = new { ID = id };
            // Returns null when no row has this ID.
            return conn.QueryFirstOrDefault<ChargeSerienNrDruckItem>(SelectStatement, param, tran);
        }

        public static IEnumerable<ChargeSerienNrDruckItem> GetListNichtGedruckt(IDbConnection conn, IDbTransaction tran, short mandantId)
        {
            var param = new { MandantId = mandantId };
            return conn.Query<ChargeSerienNrDruckItem>(SelectStatementNichtGedruckt, param, tran);
        }

        public static void Insert(IDbConnection conn, IDbTransaction tran, ChargeSerienNrDruckItem item)
        {
            // A MandantId of 0 is rejected before any SQL runs, here and also in Update and Save.
            if (item.MandantId == 0) throw new System.ArgumentNullException("MandantId");

            // SCOPE_IDENTITY runs in the same batch, so it yields the identity created by this
            // insert. SetId then stores it, so a later Save of the same item takes the Update
            // path.
            var id = conn.ExecuteScalar<int>(InsertStatement + "; SELECT SCOPE_IDENTITY();", item, tran);
            item.SetId(id);
        }

        public static void Delete(IDbConnection conn, IDbTransaction tran, ChargeSerienNrDruckItem item)
        {
            Delete(conn, tran, item.ID);
        }

        public static void Delete(IDbConnection conn, IDbTransaction tran, int id)
        {
            var param = new { ID = id };
            conn.Execute(DeleteStatement, param, tran);
        }

        public static void Update(IDbConnection conn, IDbTransaction tran, ChargeSerienNrDruckItem item)
        {
            if (item.MandantId == 0) throw new System.ArgumentNullException("MandantId");

            conn.Execute(UpdateStatement, item, tran);
        }

        public static void Save(IDbConnection conn, IDbTransaction tran, ChargeSerienNrDruckItem item)
        {
            if (item.MandantId == 0) throw new System.ArgumentNullException("MandantId");

            // ID 0 marks an item that has no row yet. After Insert the item carries its identity,
            // so calling Save again updates that same row.
            if (item.ID == 0)
                Insert(conn, tran, item);
            else
                Update(conn, tran, item);
        }
    }
}
