/*
 * Reads and writes rows of the abaZusatzkostenKreditorZonen table through the Mandant's main
 * device. GetKreditorZonenList returns the zones of one Mandant for a Kreditor and counts rows
 * with Kreditor '*' as matching every Kreditor. It can also limit the result to zones that have at
 * least one row in abaZusatzkostenKreditorZonenPreislisten. Save inserts when Id is 0 and updates
 * otherwise, and both writes clear Dirty.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    public static class ZusatzkostenKreditorZonenItemData
    {
        private const String Table = "abaZusatzkostenKreditorZonen";
        private const String Clause = "ID = @ID";
        private static readonly String InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenKreditorZonenItem(), Table, null, "ID");
        private static readonly String SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenKreditorZonenItem(), Table, Clause);
        /// <summary>
        /// A null kreditor compares equal to nothing, so in that case only rows with Kreditor '*'
        /// are returned.
        /// </summary>
        private const String ClauseKreditorZonen = "Mandant = @Mandant AND ((Kreditor = @Kreditor) OR (Kreditor = '*'))";
        private static readonly String SelectStatementKreditorZonen = SqlBuilder.GetSqlSelectString(new ZusatzkostenKreditorZonenItem(), Table, ClauseKreditorZonen);
        private static readonly String UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenKreditorZonenItem(), Table, Clause, "ID", false);
        private static readonly String DeleteStatement = "DELETE FROM " + Table + " WHERE ID = @ID";

        public static ZusatzkostenKreditorZonenItem Get(Mandant man, int id)
        {
            var parameters = new { ID = id };
            var item = GenericDeviceDapper.QueryFirstOrDefault<ZusatzkostenKreditorZonenItem>(man.MainDevice, SelectStatement, parameters);

            return item;
        }

        public static IList<ZusatzkostenKreditorZonenItem> GetKreditorZonenList(Mandant man, short mandantId, string kreditor, bool nurZonenMitPreislisten)
        {
            var sql = SelectStatementKreditorZonen;
            if (nurZonenMitPreislisten)
            {
                // The EXISTS fragment is appended after the base WHERE clause and refers to the
                // outer table by its plain name, abaZusatzkostenKreditorZonen. It therefore works
                // only while the generated SELECT does not alias that table. It keeps a zone when
                // a price-list row of the same Mandant carries the zone's ID in ZonenID.
                // ReadUncommitted lets this check read without waiting for locks, and it can then
                // see rows that are not yet committed.
                sql += " AND EXISTS ( " +
                    "\tSELECT TOP (1) ID " +
                    "\tFROM abaZusatzkostenKreditorZonenPreislisten " +
                    " zkKreditorZonenPreislisten " +
                    " WITH (ReadUncommitted) " +
                    "\tWHERE zkKreditorZonenPreislisten.Mandant = abaZusatzkostenKreditorZonen.Mandant " +
                    "\tAND zkKreditorZonenPreislisten.ZonenID = abaZusatzkostenKreditorZonen.ID)";
            }
            var parameters = new { Mandant = mandantId, Kreditor = kreditor };
            var items = new List<ZusatzkostenKreditorZonenItem>();
            // The result is not sorted, so callers get the rows in the order the database returns
            // them.
            items.AddRange(GenericDeviceDapper.Query<ZusatzkostenKreditorZonenItem>(man.MainDevice, sql, parameters));

            return items;
        }

        public static void Insert(Mandant man, ZusatzkostenKreditorZonenItem item)
        {
            // SCOPE_IDENTITY yields the identity of this INSERT, which becomes item.Id.
            item.Id = GenericDeviceDapper.ExecuteScalar<int>(man.MainDevice, InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
            item.Dirty = false;
        }

        public static void Delete(Mandant man, ZusatzkostenKreditorZonenItem item)
        {
            Delete(man, item.Id);
        }

        public static void Delete(Mandant man, int id)
        {
            var parameters = new { ID = id };
            // The DELETE affects no row when the ID does not exist.
            GenericDeviceDapper.Execute(man.MainDevice, DeleteStatement, parameters);
        }

        public static void Update(Mandant man, ZusatzkostenKreditorZonenItem item)
        {
            GenericDeviceDapper.Execute(man.MainDevice, UpdateStatement, item);
            item.Dirty = false;
        }

        public static void Save(Mandant man, ZusatzkostenKreditorZonenItem item)
        {
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }
    }
}
