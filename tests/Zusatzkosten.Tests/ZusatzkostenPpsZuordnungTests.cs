/*
 * Builds a fresh database file, seeds it from SQL scripts, runs one macro through the host's
 * command-line entry point with filter arguments, then reopens the database and checks which
 * document IDs landed in the assignment table for capture session 7.
 */
using System;
using System.IO;
using System.Linq;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Shared.Customizing;
using Xunit;

namespace Zusatzkosten.Tests
{
    public class ZusatzkostenPpsZuordnungTests
    {
        // ZK-07: the production orders of A-100 (caused by a sales order and by stock, causer types of the ERP) are taken
        // into capture session 7.
        [Fact]
        public void FaBelegeInErfassung()
        {
            belnetor.Shared.Data.Bootstrap.BoostrapDapper();
            // A GUID in the file name gives each run its own database, so runs never reuse an
            // earlier test's data.
            var file = Path.Combine(Path.GetTempPath(), "zk07-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            var data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            HostSession.Seed(file, new[] { "telrirel-seed.sql", "chk-seed.sql", "zk-seed.sql", "zk-07-fa.sql" }.Select(f => Path.Combine(data, f)));
            // The plugin path is taken from the macro type's assembly, so the host loads the macro
            // from the same build this test references.
            var plugin = typeof(belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung.BelegZuordnungPpsInsertFaBelegeToErfassung).Assembly.Location;
            try
            {
                // Exit code 0 means the run succeeded; the finally block resets the manager's
                // static state even when the assertion fails.
                Assert.Equal(0, Program.Main(new[] { "--db", file, "--plugin", plugin, "macro", "BelegZuordnungPpsInsertFaBelegeToErfassung", "_FilterErfassungsID=7", "_FilterArtikelnummer=A-100" }));
            }
            finally { GarritixDefinitionManager.Clear(); }
            // ORDER BY fixes the result order, so exactly IDs 5201 and 5202 must be present, in
            // that order.
            using (var man = HostSession.Open(file, 1, null, HostSession.DefaultUser))
                Assert.Equal(new[] { 5201, 5202 }, man.MainDevice.RealConnection.Query<int>("SELECT BelID FROM abaTmpZusatzkostenBelegZrdngPps WHERE ErfassungsID = 7 ORDER BY BelID").ToArray());
        }
    }
}
