/*
 * Stores and reads scanned positions in abaTmpMDEGescanntePositionen. Save first deletes the rows
 * that share each item's key, then inserts the items with IDs counted up from the current maximum,
 * so saving a position again replaces it. The Get methods filter by place and article, by
 * Versandeinheit and Belegjahr, or by the target document. The delete methods remove single
 * positions, a whole document, or a machine's rows whose document no longer exists.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public static class GescanntePositionenData
    {
        private static int MaxId(IDbConnection conn, IDbTransaction trans)
        {
            var stmt = "select max(ID) from abaTmpMDEGescanntePositionen";
            // An empty table gives a null maximum, which ExecuteScalar<int> returns as 0, so the
            // first ID is 1.
            var id = conn.ExecuteScalar<int>(stmt, transaction: trans);
            return id;
        }
        public static void Save(IDbConnection conn, IDbTransaction trans, IEnumerable<GescanntePositionItem> items)
        {
            DeletePositions(conn, trans, items);

            // On SQLite the ID is written explicitly; on SQL Server the ID column is left out of
            // the insert list, although p.ID is still set on the item.
            var idField = conn.DBEngine() == DatabaseEngine.SQLite ? "ID," : "";
            var idFieldVar = conn.DBEngine() == DatabaseEngine.SQLite ? "@ID," : "";
            var stmt = "insert into abaTmpMDEGescanntePositionen (" + idField + " Mandant, MachineID, MdeBelID, MdeBelPosID, Artikelnummer, MengeBasis, LagerPlatzId, SollBelegMachineId, SollBelegMdeBelId, SollBelegMdeBelPosId" +
                ", Versandeinheit, Belegjahr, Charge, MdeBelegKennzeichen, Bestandswirkung, IstLagerUmbuchung, AuspraegungID, StID, Seriennummer, Empfaenger) " +
                "VALUES (" + idFieldVar + " @Mandant, @MachineID, @MdeBelID, @MdeBelPosID, @Artikelnummer, @MengeBasis, @LagerPlatzId, @SollBelegMachineId, @SollBelegMdeBelId, @SollBelegMdeBelPosId" +
                ", @Versandeinheit, @Belegjahr, isnull(@Charge, ''), @MdeBelegKennzeichen, @Bestandswirkung , @IstLagerUmbuchung, @AuspraegungId, @StID, @Seriennummer, @Empfaenger)";
            // IDs count up from the maximum read once here: with a maximum of 41, three items get
            // 42, 43 and 44.
            var maxId = MaxId(conn, trans);

            // isnull is SQL Server syntax and SQLite needs ifnull, so on both engines a null
            // Charge is stored as an empty string.
            if (conn.DBEngine() == DatabaseEngine.SQLite) stmt = stmt.Replace("isnull(", "ifnull(");
            foreach (var p in items)
            {
                maxId++;
                p.ID = maxId;
                // A Bestandswirkung of 0 is stored as -1, and the passed item is changed as well.
                if (p.Bestandswirkung == 0) p.Bestandswirkung = -1;
                conn.Execute(stmt, p, trans);
            }
        }
        public static IEnumerable<GescanntePositionItem> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, int lagerplatzId, string artikelnummer, int auspraegungId)
        {
            var stmt = "select * from abaTmpMDEGescanntePositionen where Mandant = @manId and LagerPlatzId = @lagerplatzId and Artikelnummer = @artikelnummer and AuspraegungId = @auspraegungId";
            return conn.Query<GescanntePositionItem>(stmt, new { manId, lagerplatzId, artikelnummer, auspraegungId }, trans);
        }
        public static IEnumerable<GescanntePositionItem> Get(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr)
        {
            var stmt = "select * from abaTmpMDEGescanntePositionen where Mandant = @manId and Versandeinheit = @versandeinheit and Belegjahr = @belegJahr";
            return conn.Query<GescanntePositionItem>(stmt, new { manId, versandeinheit, belegJahr }, trans);
        }
        public static IEnumerable<GescanntePositionItem> Get4SollBeleg(IDbConnection conn, IDbTransaction trans, Int16 manId, string machineId, long mdeBelId)
        {
            var stmt = "select * from abaTmpMDEGescanntePositionen where Mandant = @manId and SollBelegMachineId = @machineId and SollBelegMdeBelId = @mdeBelId";
            return conn.Query<GescanntePositionItem>(stmt, new { manId, machineId, mdeBelId }, trans);
        }
        public static void DeletePositions(IDbConnection conn, IDbTransaction trans, IEnumerable<GescanntePositionItem> items)
        {
            // Rows are matched on the full key Mandant, MachineID, MdeBelID and MdeBelPosID, with
            // one statement per item; an empty sequence deletes nothing.
            var stmt = @"Delete from abaTmpMDEGescanntePositionen where Mandant = @Mandant and MachineID = @MachineID and MdeBelID = @MdeBelID and MdeBelPosID = @MdeBelPosID";
            foreach (var item in items)
                conn.Query(stmt, item, trans);
        }
        public static void DeleteBeleg(IDbConnection conn, IDbTransaction trans, GescanntePositionItem item)
        {
            // MdeBelPosID is left out, so every position of the document on that machine is
            // removed.
            var stmt = @"Delete from abaTmpMDEGescanntePositionen where Mandant = @Mandant and MachineID = @MachineID and MdeBelID = @MdeBelID";
            conn.Query(stmt, item, trans);
        }
        public static void ClearUnreferenced(IDbConnection conn, IDbTransaction trans, GescanntePositionItem item)
        {
            // Removes this machine's rows whose MdeBelID no longer has a document in abaMdeBelege.
            var stmt = @"Delete from abaTmpMDEGescanntePositionen where Mandant = @Mandant and MachineID = @MachineID " +
            " and not exists(select 1 from abaMdeBelege where Mandant = @Mandant and MachineID = @MachineID and MdeBelID = abaTmpMDEGescanntePositionen.MdeBelID)";
            conn.Execute(stmt, item, trans);
            // On SQLite the method ends here, so abaTmpMDEIgnoreLagerBestand is cleared only on
            // other engines.
            if (conn.DBEngine() == DatabaseEngine.SQLite) return;
            stmt = @"delete from abaTmpMDEIgnoreLagerBestand where Mandant = @Mandant and MachineID = @MachineID";
            conn.Execute(stmt, new { item.Mandant, item.MachineID }, trans);
        }
    }
}
