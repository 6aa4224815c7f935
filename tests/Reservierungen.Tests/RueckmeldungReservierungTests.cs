/*
 * Runs the host runner's garritix command against a fresh temp database, loading the feedback
 * engine and the reservation handler assembly as plug-ins, then checks the reservation rows by
 * SQL. RunGarritix wraps Program.Main and clears the registered definitions after each run, so the
 * next run can register them again.
 */
using System;
using System.IO;
using System.Linq;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Shared.Customizing;
using Xunit;

namespace Reservierungen.Tests
{
    public class RueckmeldungReservierungTests
    {
        /// <summary>
        /// The caller's first argument is the handler list (for example "146+99"), followed by the
        /// Rm.* settings; the return value is the runner's exit code, where 0 means success.
        /// </summary>
        private static int RunGarritix(string db, params string[] args)
        {
            var dir = AppDomain.CurrentDomain.BaseDirectory;
            try
            {
                return Program.Main(new[] { "--db", db, "--plugin", Path.Combine(dir, "Renlarex.OfficeLine.Pps.RueckmeldungEngine.dll"),
                    "--plugin", typeof(belnetor.Sage100.Reservierungen.GARRITIX.GarritixHandler).Assembly.Location, "garritix" }.Concat(args).ToArray());
            }
            finally { GarritixDefinitionManager.Clear(); }
        }

        // RES-01: a material feedback of 8 x M-200 for line 2001 of order 1001 (042's lists 146 and 99) takes batch CH-1 from
        // the line's reservation and books its use (type 81); deleting the feedback (101) gives it back (data/res-rm-seed.sql).
        [Fact]
        public void MaterialRueckmeldung_UsesReservationAndDeleteGivesItBack()
        {
            // A new Guid per run keeps the database files of different runs apart.
            var db = Path.Combine(Path.GetTempPath(), "resrm-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(db, 1, HostSession.DefaultUser);
            HostSession.Seed(db, new[] { "vpps10.sql", "res-fa-seed.sql", "res-rm-seed.sql" }.Select(f => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", f)).ToArray());
            // Booking and deleting reuse these same fields, so the delete targets the same
            // feedback handle 31.
            var rm = new[] { "Rm.RueckmeldungTyp=2", "Rm.BelegHandle=1001", "Rm.BelegPositionsHandle=2001", "Rm.Artikelnummer=M-200", "Rm.Menge=8",
                "Rm.LagerplatzHandle=10", "Rm.RueckmeldungsHandle=31" };
            // Each use row is shown as batch:quantity; BelPosStID is matched to feedback handle
            // 31.
            const string used = "SELECT Charge || ':' || MengeBasis FROM abaReservierungen WHERE Type = 81 AND BelID = 1001 AND BelPosID = 2001 AND BelPosStID = 31";
            Assert.Equal(0, RunGarritix(db, new[] { "146+99" }.Concat(rm).ToArray()));
            using (var man = HostSession.Open(db))
                Assert.Equal(new[] { "CH-1:8" }, man.MainDevice.RealConnection.Query<string>(used).ToArray());
            // After the delete run no type-81 row may remain for that feedback.
            Assert.Equal(0, RunGarritix(db, new[] { "101" }.Concat(rm).ToArray()));
            using (var man = HostSession.Open(db))
                Assert.Empty(man.MainDevice.RealConnection.Query<string>(used));
        }
    }
}
