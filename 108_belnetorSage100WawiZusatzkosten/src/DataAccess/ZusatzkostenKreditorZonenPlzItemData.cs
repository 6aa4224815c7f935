/*
 * Reads and writes rows of the abaZusatzkostenKreditorZonenPlz table and works out the derived
 * value PlzBis for one row from the other postal-code rows in the same zone group. Get first loads
 * the row with the generated SELECT. It then runs a second query with the same @ID parameter and
 * stores the single value it returns in PlzBis. Writes follow the usual pattern: Save inserts when
 * Id is 0 and updates otherwise, and both clear Dirty.
 */
using System;
using System.Data.SqlClient;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;


namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    public static class ZusatzkostenKreditorZonenPlzItemData
    {
        private const String Table = "abaZusatzkostenKreditorZonenPlz";
        private const String Clause = "ID = @ID";
        private static readonly String InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenKreditorZonenPlzItem(), Table, null, "ID");
        private static readonly String SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenKreditorZonenPlzItem(), Table, Clause);
        /// <summary>
        /// Builds a SELECT that returns every column of one PLZ row plus the computed PlzBis. Its
        /// subquery is the same text as in GetSelectPlzBis, so any change to the rule must be made
        /// in both places.
        /// </summary>
        private static String GetSelectStatementMitPlzBis()
        {
            var sql = "SELECT zkKreditorZonenPlz.*";
            sql += " , ( SELECT MIN(zkKreditorZonenPlz2.PlzVon) FROM abaZusatzkostenKreditorZonenPlz zkKreditorZonenPlz2 " +
                " WITH(ReadUncommitted) WHERE zkKreditorZonenPlz2.Mandant = zkKreditorZonenPlz.Mandant" +
                " AND zkKreditorZonenPlz2.ZonenID" +
                " IN(SELECT ID FROM abaZusatzkostenKreditorZonen zkKreditorZonen2 " +
                " WITH(ReadUncommitted) WHERE zkKreditorZonen2.Mandant = zkKreditorZonen.Mandant AND zkKreditorZonen2.Gruppe = zkKreditorZonen.Gruppe) AND zkKreditorZonenPlz2.Land = zkKreditorZonenPlz.Land" +
                " AND((REPLACE(zkKreditorZonenPlz2.PlzVon, '*', '') > REPLACE(zkKreditorZonenPlz.PlzVon, '*', ''))" +
                " OR(zkKreditorZonenPlz2.PlzVon = '*'))    ) AS PlzBis";
            sql += " FROM abaZusatzkostenKreditorZonenPlz zkKreditorZonenPlz WITH(ReadUnCommitted)" +
                " INNER JOIN abaZusatzkostenKreditorZonen zkKreditorZonen " +
                " WITH(ReadUncommitted) " +
                "  ON zkKreditorZonen.ID = zkKreditorZonenPlz.ZonenID";
            sql += " WHERE zkKreditorZonenPlz.ID = @ID";
            return sql;
        }

        /// <summary>
        /// Builds the query for PlzBis alone. For a row R, it takes the smallest PlzVon among PLZ
        /// rows of the same Mandant and Land whose zone has the same Mandant and Gruppe as R's
        /// zone. A row counts as a candidate when its PlzVon with '*' removed is greater than R's,
        /// or when its PlzVon is '*'. For example, with PlzVon values 10000, 20000 and 30000 in the
        /// group, R = 10000 gets 20000. The values are compared as strings, character by character,
        /// and when there is no candidate MIN gives NULL.
        /// </summary>
        private static String GetSelectPlzBis()
        {
            var sql = "SELECT ";
            sql += " ( SELECT MIN(zkKreditorZonenPlz2.PlzVon) FROM abaZusatzkostenKreditorZonenPlz zkKreditorZonenPlz2 " +
                " WITH(ReadUncommitted) WHERE zkKreditorZonenPlz2.Mandant = zkKreditorZonenPlz.Mandant" +
                " AND zkKreditorZonenPlz2.ZonenID" +
                " IN(SELECT ID FROM abaZusatzkostenKreditorZonen zkKreditorZonen2 " +
                " WITH(ReadUncommitted) WHERE zkKreditorZonen2.Mandant = zkKreditorZonen.Mandant AND zkKreditorZonen2.Gruppe = zkKreditorZonen.Gruppe) AND zkKreditorZonenPlz2.Land = zkKreditorZonenPlz.Land" +
                " AND((REPLACE(zkKreditorZonenPlz2.PlzVon, '*', '') > REPLACE(zkKreditorZonenPlz.PlzVon, '*', ''))" +
                " OR(zkKreditorZonenPlz2.PlzVon = '*'))    ) AS PlzBis";
            sql += " FROM abaZusatzkostenKreditorZonenPlz zkKreditorZonenPlz WITH(ReadUnCommitted)" +
                " INNER JOIN abaZusatzkostenKreditorZonen zkKreditorZonen " +
                " WITH(ReadUncommitted) " +
                "  ON zkKreditorZonen.ID = zkKreditorZonenPlz.ZonenID";
            sql += " WHERE zkKreditorZonenPlz.ID = @ID";
            return sql;
        }

        private static readonly String UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenKreditorZonenPlzItem(), Table, Clause, "ID", false);
        private static readonly String DeleteStatement = "DELETE FROM " + Table + " WHERE ID = @ID";

        public static ZusatzkostenKreditorZonenPlzItem Get(Mandant man, int id)
        {
            var parameters = new { ID = id };
            var item = GenericDeviceDapper.QueryFirstOrDefault<ZusatzkostenKreditorZonenPlzItem>(man.MainDevice, SelectStatement, parameters);
            // PlzBis is looked up only when the row exists. For an unknown ID, Get returns null
            // without running the second query.
            if (item != null)
            {
                item.PlzBis = GenericDeviceDapper.ExecuteScalar<string>(man.MainDevice, GetSelectPlzBis(), parameters);
            }
            return item;
        }

        public static void Insert(Mandant man, ZusatzkostenKreditorZonenPlzItem item)
        {
            // SCOPE_IDENTITY gives the new row's identity, which is written back to item.Id.
            item.Id = GenericDeviceDapper.ExecuteScalar<int>(man.MainDevice, InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
            item.Dirty = false;
        }

        public static void Delete(Mandant man, ZusatzkostenKreditorZonenPlzItem item)
        {
            Delete(man, item.Id);
        }

        public static void Delete(Mandant man, int id)
        {
            var parameters = new { ID = id };
            GenericDeviceDapper.Execute(man.MainDevice, DeleteStatement, parameters);
        }

        public static void Update(Mandant man, ZusatzkostenKreditorZonenPlzItem item)
        {
            GenericDeviceDapper.Execute(man.MainDevice, UpdateStatement, item);
            // PlzBis is recomputed on every Get. After PlzVon changes, both this row and the other
            // rows of its group show their new PlzBis on their next load.
            item.Dirty = false;
        }

        public static void Save(Mandant man, ZusatzkostenKreditorZonenPlzItem item)
        {
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }
    }
}
