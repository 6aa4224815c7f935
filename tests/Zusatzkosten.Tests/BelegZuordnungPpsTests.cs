using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Shared.Customizing;
using Xunit;

namespace Zusatzkosten.Tests
{
    public class BelegZuordnungPpsTests
    {
        private static int RunMacro(string db, params string[] args)
        {
            GarritixDefinitionManager.Clear();
            var plugin = typeof(belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung.BelegZuordnungPpsInsertFaBelegeToErfassung).Assembly.Location;
            return Program.Main(new[] { "--db", db, "--plugin", plugin, "macro" }.Concat(args).ToArray());
        }

        // ZK-07: production orders 6001 and 6002 are added to PPS session 5 (data/zk-pps-seed.sql) with the filter's cost type; once 6001 is finished, the
        // session's update refreshes both rows (6001 finished, 6002 not) instead of adding others.
        [Fact]
        public void PpsSession_InsertThenUpdate_RowsRefreshed()
        {
            belnetor.Shared.Data.Bootstrap.BoostrapDapper(); // the ERP's booleans (-1/0), as 029's handler registers them
            var db = Path.Combine(Path.GetTempPath(), "zk-pps-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(db, 1, HostSession.DefaultUser);
            var data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            HostSession.Seed(db, new[] { "telrirel-seed.sql", "chk-seed.sql", "zk-seed.sql", "zk-pps-seed.sql" }.Select(f => Path.Combine(data, f)));
            Assert.Equal(0, RunMacro(db, "BelegZuordnungPpsInsertFaBelegeToErfassung", "_FilterErfassungsID=5", "_FilterBelIDVon=6001", "_FilterBelIDBis=6002", "_FilterKostenart=FRACHT"));
            using (var man = HostSession.Open(db))
                man.MainDevice.RealConnection.Execute("UPDATE ELBELORPpsFaBelege SET IstBeendet = -1 WHERE BelID = 6001");
            Assert.Equal(0, RunMacro(db, "BelegZuordnungPpsUpdateFaBelegeToErfassung", "_FilterErfassungsID=5"));
            using (var man = HostSession.Open(db))
            {
                var rows = man.MainDevice.RealConnection.Query<(int, int, string)>("SELECT BelID, FaIstBeendet, Kostenart FROM abaTmpZusatzkostenBelegZrdngPps WHERE ErfassungsID = 5 ORDER BY BelID").ToList();
                Assert.Equal(new[] { (6001, -1, "FRACHT"), (6002, 0, "FRACHT") }, rows);
            }
        }

        // A variant id without an article number is no filter: both orders of session 5 are added.
        [Fact]
        public void PpsSession_InsertVariantWithoutArticle_NoVariantFilter()
        {
            belnetor.Shared.Data.Bootstrap.BoostrapDapper();
            var db = Path.Combine(Path.GetTempPath(), "zk-pps-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(db, 1, HostSession.DefaultUser);
            var data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            HostSession.Seed(db, new[] { "telrirel-seed.sql", "chk-seed.sql", "zk-seed.sql", "zk-pps-seed.sql" }.Select(f => Path.Combine(data, f)));
            Assert.Equal(0, RunMacro(db, "BelegZuordnungPpsInsertFaBelegeToErfassung", "_FilterErfassungsID=5", "_FilterAuspraegungID=3"));
            using (var man = HostSession.Open(db))
                Assert.Equal(new[] { 6001, 6002 }, man.MainDevice.RealConnection.Query<int>("SELECT BelID FROM abaTmpZusatzkostenBelegZrdngPps WHERE ErfassungsID = 5 ORDER BY BelID"));
        }

        // Stored costs of order 6001 (freight 10.00) merged into the session's line of the same key that has no amount yet:
        // the line takes the amount over.
        [Fact]
        public void PpsMerge_AmountIntoLineWithoutAmount_TakesAmount()
        {
            var items = new List<BelegZuordnungPpsItem> { new BelegZuordnungPpsItem { Mandant = 1, ErfassungsId = 5, BelId = 6001, Kostenart = "FRACHT" } };
            BelegZuordnungPpsItem.Merge(items, new BelegZuordnungPpsItem { Mandant = 1, ErfassungsId = 5, BelId = 6001, Kostenart = "FRACHT", BetragGebucht = 10m, BetragNeu = 10m });
            Assert.Equal(10m, items.Single().BetragGebucht);
            Assert.Equal(10m, items.Single().BetragNeu);
        }
    }
}
