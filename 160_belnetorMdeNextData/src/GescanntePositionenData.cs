/*
 * Keeps the scanned positions of mobile devices in abaTmpMDEGescanntePositionen and runs all SQL
 * through Dapper on the caller's connection and transaction. Save first removes any rows that
 * share an item's Mandant, MachineID, MdeBelID and MdeBelPosID through DeletePositions. It then
 * numbers the items upward from the current highest ID and inserts them one by one. The Get
 * methods read rows back by storage place and article, by shipping unit and year, or by target
 * document. The delete methods remove rows per position, per document or per device, and SQL is
 * rewritten where SQLite differs.
 */
using belnetor.Data;
using belnetor.MdeNext.Data;
using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// Datenspeicher für Scanpositionen auf mobilen Endgeräten
    /// </summary>
    public static class GescanntePositionenData
    {
        /// <summary>
        /// Reads the highest ID inside the caller's transaction; Save counts upward from this value
        /// for each new row.
        /// </summary>
        private static int MaxId(IDbConnection conn, IDbTransaction trans)
        {
            var sql = "select max(ID) from abaTmpMDEGescanntePositionen";

            return conn.ExecuteScalar<int>(sql, null, trans);
        }

        /// <summary>
        /// Spreichert die Eingaben in der Datenbank
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="items"></param>
        public static void Save(IDbConnection conn, IDbTransaction trans, IEnumerable<GescanntePositionItem> items)
        {
            // This runs before the insert, so saving a position again replaces its earlier row
            // instead of adding a second one. The items are enumerated here and again in the loop
            // below, so the sequence must yield the same items both times.
            DeletePositions(conn, trans, items);

            // Only SQLite gets the ID column in the insert; on other engines item.ID is still set
            // below but is not part of the statement.
            var columns = conn.DBEngine() == DatabaseEngine.SqLite ? "ID," : "";
            var values = conn.DBEngine() == DatabaseEngine.SqLite ? "@ID," : "";

            var sql = $@"insert into abaTmpMDEGescanntePositionen (
                            {columns}
                            Mandant, MachineID, MdeBelID, MdeBelPosID, Artikelnummer, MengeBasis,
                            LagerPlatzId, SollBelegMachineId, SollBelegMdeBelId, SollBelegMdeBelPosId,
                            Versandeinheit, Belegjahr, Charge, MdeBelegKennzeichen, Bestandswirkung, IstLagerUmbuchung, 
                            AuspraegungID, StID, Seriennummer, Empfaenger) 
                        VALUES (
                            {values} @Mandant , @MachineID, @MdeBelID, @MdeBelPosID, @Artikelnummer, @MengeBasis,
                            @LagerPlatzId, @SollBelegMachineId, @SollBelegMdeBelId, @SollBelegMdeBelPosId,
                            @Versandeinheit, @Belegjahr, isnull(@Charge, '') , @MdeBelegKennzeichen, @Bestandswirkung, @IstLagerUmbuchung, 
                            @AuspraegungId, @StID, @Seriennummer, @Empfaenger)";

            // Example: with a current maximum of 41 and three items, the items receive IDs 42, 43
            // and 44 in enumeration order.
            var currMaxID = MaxId(conn, trans);

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                // SQLite has no isnull function and ifnull gives the same result, so a null Charge
                // is stored as an empty string on both engines.
                sql = sql.Replace("isnull(", "ifnull(");
            }

            foreach (var item in items)
            {
                currMaxID++;
                // The ID is written back onto the caller's item, so each item keeps the value
                // counted for it.
                item.ID = currMaxID;

                // A Bestandswirkung of zero is stored as -1; any other value is stored unchanged.
                if (item.Bestandswirkung == 0)
                {
                    // Negative Bestandswirkungen werden als 0 supperniert
                    item.Bestandswirkung = -1;
                }

                // Each item gets one insert, and Dapper binds the statement parameters to the
                // item's properties of the same names.
                conn.Execute(sql, item, trans);
            }
        }

        /// <summary>
        /// Liefert die gesamte Scan menge für LagerplatzId, Artikelnummer und Ausprägung
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="lagerplatzId"></param>
        /// <param name="artikelnummer"></param>
        /// <param name="auspraegungId"></param>
        /// <returns></returns>
        public static IEnumerable<GescanntePositionItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int lagerplatzId, string artikelnummer, int auspraegungId)
        {
            var sql = @"select * from abaTmpMDEGescanntePositionen 
                        where Mandant = @manId and LagerPlatzId = @lagerplatzId and Artikelnummer = @artikelnummer and AuspraegungId = @auspraegungId";

            // buffered: true reads all rows before returning, so the result can be enumerated more
            // than once without querying again.
            return conn.Query<GescanntePositionItem>(sql, new { manId, lagerplatzId, artikelnummer, auspraegungId }, trans, buffered: true);
        }

        /// <summary>
        /// Gibt die gescannte Menge auf Grund der Versandeinheit zurück
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="versandeinheit"></param>
        /// <param name="belegJahr"></param>
        /// <returns></returns>
        public static IEnumerable<GescanntePositionItem> Get(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr)
        {
            var sql = @"select * from abaTmpMDEGescanntePositionen 
                        where Mandant = @manId and Versandeinheit = @versandeinheit and Belegjahr = @belegJahr";

            return conn.Query<GescanntePositionItem>(sql, new { manId, versandeinheit, belegJahr }, trans, buffered: true);
        }

        /// <summary>
        /// Gibt alle Positionen für einen Beleg zurück
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="machineId"></param>
        /// <param name="mdeBelId"></param>
        /// <returns></returns>
        public static IEnumerable<GescanntePositionItem> Get4SollBeleg(IDbConnection conn, IDbTransaction trans, short manId, string machineId, long mdeBelId)
        {
            var sql = @"select * from abaTmpMDEGescanntePositionen 
                        where Mandant = @manId and SollBelegMachineId = @machineId and SollBelegMdeBelId = @mdeBelId";

            return conn.Query<GescanntePositionItem>(sql, new { manId, machineId, mdeBelId }, trans, buffered: true);
        }

        /// <summary>
        /// Löscht alle gescannten Positionen für einen Beleg
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="items"></param>
        public static void DeletePositions(IDbConnection conn, IDbTransaction trans, IEnumerable<GescanntePositionItem> items)
        {
            // Each item deletes only the rows that match all four of its key columns; an empty
            // sequence deletes nothing.
            var sql = "Delete from abaTmpMDEGescanntePositionen where Mandant = @Mandant and MachineID = @MachineID and MdeBelID = @MdeBelID and MdeBelPosID = @MdeBelPosID";

            foreach (var item in items)
            {
                conn.Query(sql, item, trans, buffered: true);
            }
        }

        /// <summary>
        /// Löscht alle Beleg-Positionen für einen Beleg
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="item"></param>
        public static void DeleteBeleg(IDbConnection conn, IDbTransaction trans, GescanntePositionItem item)
        {
            // Unlike DeletePositions, MdeBelPosID is not in the filter, so every position of the
            // document on that device is removed.
            var sql = "Delete from abaTmpMDEGescanntePositionen where Mandant = @Mandant and MachineID = @MachineID and MdeBelID = @MdeBelID";

            conn.Query(sql, item, trans, buffered: true);
        }

        /// <summary>
        /// Removes this device's scanned rows whose MdeBelID has no header in abaMdeBelege for the
        /// same Mandant and MachineID. On engines other than SQLite it then also deletes all
        /// abaTmpMDEIgnoreLagerBestand rows of the device. Only Mandant and MachineID are read from
        /// the item.
        /// </summary>
        public static void ClearUnreferenced(IDbConnection conn, IDbTransaction trans, GescanntePositionItem item)
        {
            var sql = @"Delete from abaTmpMDEGescanntePositionen where Mandant = @Mandant and MachineID = @MachineID 
                        and not exists(select 1 from abaMdeBelege where Mandant = @Mandant and MachineID = @MachineID 
                                                            and MdeBelID = abaTmpMDEGescanntePositionen.MdeBelID)";

            conn.Execute(sql, item, trans);

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                return;
            }

            sql = "delete from abaTmpMDEIgnoreLagerBestand where Mandant = @Mandant and MachineID = @MachineID";

            conn.Execute(sql, new { item.Mandant, item.MachineID }, trans);
        }
    }
}
