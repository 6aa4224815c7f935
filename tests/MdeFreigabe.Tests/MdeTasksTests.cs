/*
 * Runs the MDE scheduled tasks the way the task runner does: by key and a "Name:=value" parameter
 * string, through a TaskHandlerCatalog, against a fresh company database seeded from
 * mdefreigabe-seed.sql. Each test opens its own Mandant, starts one task or job, then checks the
 * rows it left through the Mandant's raw connection. The assembly attribute below makes xUnit run
 * all test classes of this assembly one after another.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.GeplanteAufgaben.Mde.Jobs;
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Sage100.Wawi.Mde.Jobs;
using Dapper;
using Renlarex.OfficeLine.Engine;
using RenlarexHost;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MdeFreigabe.Tests
{
    /// <summary>The MDE tasks of 006, started as the task runner starts them: key, parameter string, Mandant of the host stand-in.</summary>
    public class MdeTasksTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so each test gets its own folder and its own
        /// erp.db.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "mdetasks-" + Guid.NewGuid().ToString("N"));
        private readonly TaskHandlerCatalog _catalog = new TaskHandlerCatalog();

        public MdeTasksTests()
        {
            Directory.CreateDirectory(_dir);
            // Only handlers found in the assembly of MdeBelegeHistorie can be started; every key
            // used below is looked up there.
            _catalog.Add(typeof(MdeBelegeHistorie).Assembly);
        }

        /// <summary>
        /// The recursive delete needs the database closed first, which the using block around each
        /// Mandant ensures.
        /// </summary>
        public void Dispose() => Directory.Delete(_dir, true);

        private Mandant Open() =>
            HostSession.Open(Path.Combine(_dir, "erp.db"), 1, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "mdefreigabe-seed.sql") });

        /// <summary>
        /// The task gets the Mandant, its id and its open connection, no cancellation, and null as
        /// its last argument.
        /// </summary>
        private void Run(Mandant man, string key, string parameter) =>
            _catalog.Run(key, parameter, man, man.Id, man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null);

        [Fact]
        public void MdeBelegeHistorie_moves_only_processed_documents_older_than_the_days()
        {
            using (var man = Open())
            {
                // With Days:=90 only 2603020001 of the three MDE01 documents moves; 2602010001 is
                // the pending document that VerarbeitungMdeBelege still reports as unprocessed.
                Run(man, "MdeBelegeHistorie", "Days:=90");

                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                Assert.Equal(new[] { 2602010001L, 2612100001L }, conn.Query<long>("SELECT MdeBelID FROM abaMdeBelege WHERE MachineID = 'MDE01' ORDER BY MdeBelID"));
                Assert.Equal(new[] { 2603020001L }, conn.Query<long>("SELECT MdeBelID FROM abaMdeHistorieBelege WHERE MachineID = 'MDE01'"));
                // Positions move with their header: one row in the history table, none left in the
                // live one.
                Assert.Equal(1, conn.ExecuteScalar<int>("SELECT COUNT(*) FROM abaMdeHistorieBelPos WHERE MdeBelID = 2603020001"));
                Assert.Equal(0, conn.ExecuteScalar<int>("SELECT COUNT(*) FROM abaMdeBelegePositionen WHERE MdeBelID = 2603020001"));
            }
        }

        [Fact]
        public void BelegfreigabeAbf_reads_the_view_and_stops_at_the_licence_check()
        {
            using (var man = Open())
            {
                Run(man, "BelegfreigabeAbf", "ReferenzTyp:=VK;TableView:=abavwMdeFreigabeTest");

                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                Assert.Equal(0, conn.ExecuteScalar<int>("SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelegkennzeichen = 'KOS'"));
                // The task logs "Ende" as its last status even though the job refused the release,
                // and no KOS document was written.
                Assert.Equal("Ende", conn.Query<string>("SELECT Status FROM abaGeplanteAufgabenLog WHERE TaskKey = 'BelegfreigabeAbf' ORDER BY ID").Last());

                // the job the task starts, with the task's settings: the one order of the view is refused by the licence check
                var job = new BelegfreigabeAbfJob(man, new MdeBuildFreigabeConfig
                {
                    ReferenzTyp = "VK", ReferenzTypShortValue = "VK", FreigabeSicht = "ABAVWMDEFREIGABETEST",
                    AutoFreigabeMode = BelegfreigabeAutomatischModus.FreigabeTrySemaphore, PositionFreigabeMode = BelegPositionFreigabeModus.MitPositionen
                });
                job.Execute();
                // The view yields one release key whose document list is just "6001", and the
                // licence check then refuses it.
                Assert.Single(job.MdeFreigabeKeys);
                Assert.Equal("6001", job.MdeFreigabeKeys[0].BelIdList);
                Assert.Contains("Für mobile Datenerfassung (46) ist keine", job.Errors.GetDescriptionSummary());
            }
        }

        // TASK-05: production orders without a batch are grouped at the production release level (here by date), not at
        // the sales one (here by document)
        [Fact]
        public void BelegfreigabePps_groups_at_the_production_release_level()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                // Two positions of order 7002, both without a batch, with start dates a day apart.
                conn.Execute("CREATE VIEW abavwMdeFreigabePpsEbene AS SELECT 1 AS Mandant, NULL AS BatchID, 7002 AS BelId, 1 AS BelPosId, 'PPS' AS MdeBelegkennzeichen, 'sa' AS MdeUserDestination, '2026-12-01' AS Sollstarttermin"
                    + " UNION ALL SELECT 1, NULL, 7002, 2, 'PPS', 'sa', '2026-12-02'");
                conn.Execute("INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250200458, 0, '*', '0'), (1, 250200473, 0, '*', '2')");

                var keys = BelegfreigabeSage100Data.GetBelegeProduktion2Freigeben(man, "abavwMdeFreigabePpsEbene");

                // Grouping by date gives one key per position, formatted as document::position,
                // rather than one key for the whole order.
                Assert.Equal(new[] { "7002::1", "7002::2" }, keys.Select(k => k.BelPosIdList).OrderBy(k => k));
            }
        }

        [Fact]
        public void VerarbeitungMdeBelege_posts_the_pending_document_with_its_builder_and_stores_the_refusal_on_it()
        {
            using (var man = Open())
            {
                // An empty parameter string runs the task with its defaults.
                Run(man, "VerarbeitungMdeBelege", "");

                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                var doc = conn.QuerySingle("SELECT IstVerarbeitet, Status, MdeFehler FROM abaMdeBelege WHERE MdeBelID = 2602010001");
                // The refusal leaves the document unprocessed (0), with status 1 and the licence
                // text in MdeFehler.
                Assert.Equal(0L, (long)doc.IstVerarbeitet);
                Assert.Equal(1L, (long)doc.Status);
                Assert.StartsWith("Für mobile Datenerfassung (46) ist keine Lizenz vorhanden.", (string)doc.MdeFehler);
            }
        }

        [Fact]
        public void MdeZeitenHistorie_moves_booked_feedbacks_older_than_the_days()
        {
            using (var man = Open())
            {
                Run(man, "MdeZeitenHistorie", "Days:=90");

                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                // Days:=90 moves only 2603010001; 2612150001 and 2612180001 stay in the live
                // table.
                Assert.Equal(new[] { 2612150001L, 2612180001L }, conn.Query<long>("SELECT MdeRueckMeldungID FROM abaMdeRueckMeldungen WHERE MachineID = 'MDE01' ORDER BY MdeRueckMeldungID"));
                Assert.Equal(new[] { 2603010001L }, conn.Query<long>("SELECT MdeRueckMeldungID FROM abaMdeHistorieRueckmeldungen WHERE MachineID = 'MDE01'"));
            }
        }
    }
}
