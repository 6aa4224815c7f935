/*
 * Drives the packaging-regulation code end to end, each test against its own copy of the seeded
 * company database from VpvDatabase. Saving a sales document goes through
 * RenlarexHost.Program.Main with the plugin DLL. The macros HistorieRefresh and HistorieExecute
 * run directly through RunMacro, and the scheduled task runs through a TaskHandlerCatalog. Each
 * test then reads the queue table abaVerpackVerordnungRecalc, the history tables and the run logs
 * with Dapper. HistorieRefresh writes queue rows that HistorieExecute later turns into history
 * rows and marks processed.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.GeplanteAufgaben.VerpackVerordnung;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.VerpackVerordnung;
using belnetor.Sage100.Wawi.VerpackVerordnung.Helper;
using belnetor.Sage100.Wawi.VerpackVerordnung.RealTimeData.Macros;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace VerpackV.Tests
{
    /// <summary>The jobs of 104/105/008 (packaging regulation) as the host and the task runner start them.</summary>
    public class VerpackVJobTests
    {
        /// <summary>
        /// Resolves a file copied next to the test assembly, such as the plugin DLL handed to the
        /// host.
        /// </summary>
        private static string Bin(string file) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file);

        /// <summary>
        /// Parameter set for HistorieRefresh, with every value passed as a string: capture type
        /// 4000, year 2026, months as a semicolon list such as "1;2", an empty article number, and
        /// the direct flag written as "true" or "false".
        /// </summary>
        private static NamedParameters Refresh(string monat, bool direct) => new NamedParameters
        {
            new NamedParameter("_pErfassungsart", "4000"), new NamedParameter("_pBelegjahr", "2026"),
            new NamedParameter("_pMonat", monat), new NamedParameter("_pArtikelnummer", ""),
            new NamedParameter("_pAuspraegungID", "0"), new NamedParameter("_pHistorieRefreshDirect", direct ? "true" : "false")
        };

        /// <summary>
        /// Runs a macro and fails the test when the macro sets its cancel flag, using the macro's
        /// own message as the failure text.
        /// </summary>
        private static void RunMacro(Mandant man, MacroProcessBase macro, NamedParameters prms)
        {
            macro.Run(man, prms, out var cancel, out var message);
            Assert.False(cancel, message);
        }

        // VPV-01: saving sales document 9001 (GARRITIX BelegEditierenVK, 104's handler loaded by the host runner) queues
        // its article for recalculation.
        [Fact]
        public void BelegEditierenVK_queues_the_document_article()
        {
            // The file is created first so that the setup connection, the host run and the final
            // check all work on the same database.
            var file = VpvDatabase.NewFile();
            // The seeded queue row is deleted so that any row found afterwards was written by the
            // handler; this connection is disposed before the host opens the file.
            using (var man = VpvDatabase.Open(file))
                man.MainDevice.RealConnection().Execute("DELETE FROM abaVerpackVerordnungRecalc");

            // The host must return exit code 0; the arguments give the database, the plugin, then
            // the handler and the document ID to save.
            Assert.Equal(0, RenlarexHost.Program.Main(new[] { "--db", file, "--plugin", Bin("belnetor.Sage100.Wawi.VerpackVerordnung.dll"),
                                                              "garritix", "BelegEditierenVK", "BelID=9001" }));

            using (var man = VpvDatabase.Open(file))
            {
                // QuerySingle throws unless exactly one row exists, so this also checks that the
                // handler queued a single article.
                var row = man.MainDevice.RealConnection().QuerySingle("SELECT Erfassungsart, Periode, Artikelnummer, VerarbeitetStatus FROM abaVerpackVerordnungRecalc");
                // The casts to long unbox the dynamic columns; 2026001 is the period of month 1 of
                // 2026, and status 0 marks the row as not yet processed.
                Assert.Equal(4000L, (long)row.Erfassungsart);
                Assert.Equal(2026001L, (long)row.Periode);
                Assert.Equal("VPV-100", (string)row.Artikelnummer);
                Assert.Equal(0L, (long)row.VerarbeitetStatus);
            }
        }

        // An article that opts out of the statistic leaves the document's other positions queued.
        [Fact]
        public void BelegEditierenVK_queues_the_other_positions_of_an_opted_out_article()
        {
            var file = VpvDatabase.NewFile();
            using (var man = VpvDatabase.Open(file))
            {
                var conn = man.MainDevice.RealConnection();
                conn.Execute("DELETE FROM abaVerpackVerordnungRecalc");
                // -1 sets the opt-out flag on VPV-100; the inserts add article VPV-101 and a
                // second position, BelPosID 9102, on the same document 9001, so the document holds
                // one opted-out position and one normal position.
                conn.Execute("UPDATE ELBELORArtikel SET USER_OhneVerpackungStatistikmengen = -1 WHERE Artikelnummer = 'VPV-100'");
                conn.Execute("INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit) VALUES (1, 'VPV-101', 'VPV', 'Zweiter Artikel', 'Stk')");
                conn.Execute("INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis, GesamtpreisInternEW) " +
                             "VALUES (1, 9001, 9102, 2, 1, 'VPV-101', 0, 'Zweiter Artikel', 'Stk', 5, 5, 1, 5, 5)");
            }

            Assert.Equal(0, RenlarexHost.Program.Main(new[] { "--db", file, "--plugin", Bin("belnetor.Sage100.Wawi.VerpackVerordnung.dll"),
                                                              "garritix", "BelegEditierenVK", "BelID=9001" }));

            using (var man = VpvDatabase.Open(file))
                Assert.Equal("VPV-101", man.MainDevice.RealConnection().QuerySingle<string>("SELECT Artikelnummer FROM abaVerpackVerordnungRecalc"));
        }

        // VPV-02: macro HistorieRefresh (no direct refresh) rebuilds the queue of the chosen months from the documents of
        // the company's packaging document types.
        [Fact]
        public void HistorieRefresh_rebuilds_the_queue_from_the_documents()
        {
            using (var man = VpvDatabase.Open())
            {
                // Two months are requested, but only one row is expected: the row for period
                // 2026001, where document 9001 lies.
                RunMacro(man, new HistorieRefresh(), Refresh("1;2", false));

                var conn = man.MainDevice.RealConnection();
                var rows = conn.Query("SELECT Periode, Artikelnummer, VerarbeitetStatus FROM abaVerpackVerordnungRecalc").ToList();
                Assert.Single(rows);
                Assert.Equal(2026001L, (long)rows[0].Periode);
                Assert.Equal(0L, (long)rows[0].VerarbeitetStatus);
                // The memo lists the year, the periods derived from months 1 and 2, and "alle" for
                // the empty article number; QuerySingle also checks that the run was logged
                // exactly once.
                Assert.Equal("Belegjahr: 2026; Perioden: 2026001, 2026002; Artikel: alle",
                             conn.QuerySingle<string>("SELECT Memo FROM abaVerpackVerordnungAusfuehrungsZeiten"));
            }
        }

        // VPV-03: macro HistorieExecute builds the history of the open queue row: quantity, ingredient in grams, country, account.
        [Fact]
        public void HistorieExecute_saves_the_history_of_the_queue()
        {
            using (var man = VpvDatabase.Open())
            {
                // The empty parameter set leaves the macro to work on the open queue row from the
                // seed.
                RunMacro(man, new HistorieExecute(), new NamedParameters());

                var conn = man.MainDevice.RealConnection();
                var hist = conn.QuerySingle("SELECT ID, Periode, Artikelnummer, MengeBasis, GesamtpreisInternEW FROM abaVerpackVerordnungHistorie");
                Assert.Equal(2026001L, (long)hist.Periode);
                // Convert.ToDecimal accepts whichever numeric type the provider returns for these
                // columns, so the check does not depend on how the column is stored.
                Assert.Equal(10m, Convert.ToDecimal(hist.MengeBasis));
                Assert.Equal(25m, Convert.ToDecimal(hist.GesamtpreisInternEW));
                // The ingredient rows hang off the history row by HistorieID; the country and
                // account tables are read without a filter, and QuerySingle requires that each
                // holds exactly one row.
                var stoff = conn.QuerySingle("SELECT Inhaltsstoff, MengeInGramm FROM abaVerpackVerordnungHistorieInhaltsstoffe WHERE HistorieID = @id", new { id = hist.ID });
                Assert.Equal("PAPIER", (string)stoff.Inhaltsstoff);
                Assert.Equal(120m, Convert.ToDecimal(stoff.MengeInGramm));
                Assert.Equal("DE", conn.QuerySingle<string>("SELECT Land FROM abaVerpackVerordnungHistorieInhaltsstoffeLaender"));
                Assert.Equal("D10000", conn.QuerySingle<string>("SELECT Kto FROM abaVerpackVerordnungHistorieKto"));
                // After a successful run the queue row's status has moved from 0 to 1.
                Assert.Equal(new[] { 1L }, conn.Query<long>("SELECT VerarbeitetStatus FROM abaVerpackVerordnungRecalc"));
            }
        }

        // VPV-04: master data read and delete (disposal companies by active flag, periods of months).
        [Fact]
        public void Stammdaten_get_and_delete()
        {
            using (var man = VpvDatabase.Open())
            {
                // Get without a flag yields only the active disposal company, while passing false
                // yields both seeded ones, ALTENTS included.
                Assert.Equal(new[] { "GRUENPUNKT" }, EntsorgerData.Get(man).Select(e => e.Entsorger));
                Assert.Equal(2, EntsorgerData.Get(man, false).Count());
                Assert.Equal("Duales System Grün", EntsorgerData.Get(man, "GRUENPUNKT").Bezeichnung);
                Assert.Equal("Papier/Pappe/Karton", InhaltsstoffData.Get(man, "PAPIER").Bezeichnung);
                // Month 2 of 2026 maps to period 2026002, in line with 2026001 for month 1 in the
                // other tests.
                Assert.Equal(new[] { 2026002 }, PeriodenHelper.GetPerioden(man, 2026, new[] { 2 }));

                // After the delete, the lookup by key yields null and the full list shrinks from
                // two entries to one.
                EntsorgerData.Delete(man, "ALTENTS");
                Assert.Null(EntsorgerData.Get(man, "ALTENTS"));
                Assert.Single(EntsorgerData.Get(man, false));
            }
        }

        // VPV-05: the licence edit of the packaging regulation (app 71) ends at the licence library's refusal.
        [Fact]
        public void Licence_is_refused()
        {
            using (var man = VpvDatabase.Open())
            {
                var errors = new ApplicationStateInfo();
                // The application ID is the enum value cast to short; errors collects the refusal
                // text that is checked below.
                var lic = Security.GetLicense(man, (short)Constants.Lizenzierung.SecurityApps.VerpackVerordnung,
                                              "Verpackungsverordnung", 1, false, false, true, errors);
                Assert.False(lic.bIstVollversion);
                Assert.Contains("keine Lizenz", errors.GetDescriptionSummary());
            }
        }

        // TASK-16: the task VerpackVerordnungHistorieRefresh (008) builds the history and logs start, progress and end.
        [Fact]
        public void Task_HistorieRefresh_builds_the_history_and_logs_the_run()
        {
            using (var man = VpvDatabase.Open())
            {
                // The catalog can find the task by its key only after the handlers from the
                // assembly holding VerpackVerordnungHistorieRefresh have been added.
                var catalog = new TaskHandlerCatalog();
                catalog.Add(typeof(VerpackVerordnungHistorieRefresh).Assembly);
                var conn = man.MainDevice.RealConnection();
                catalog.Run("VerpackVerordnungHistorieRefresh", "", man, man.Id, conn, CancellationToken.None, null);

                Assert.Equal(1, conn.QuerySingle<int>("SELECT COUNT(*) FROM abaVerpackVerordnungHistorie"));
                // The log rows are ordered by ID, so First and Last are the earliest and latest
                // entries of the run.
                var status = conn.Query<string>("SELECT Status FROM abaGeplanteAufgabenLog WHERE TaskKey = 'VerpackVerordnungHistorieRefresh' ORDER BY ID").ToList();
                Assert.Equal("Start", status.First());
                Assert.Contains("Fortschritt", status);
                Assert.Equal("Ende", status.Last());
            }
        }

        // Rules of the queue rebuild: months outside 1..12 mean the whole year; a single month leaves the other
        // months' rows alone; only the document types of the company setting count; accounts flagged "without
        // statistics quantities" are left out; purchase without its setting finds nothing.
        [Fact]
        public void Queue_rebuild_scope_rules()
        {
            using (var man = VpvDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                // Months 13 and 0 both lie outside 1..12, so the memo lists the same two periods
                // that an explicit "1;2" gives.
                RunMacro(man, new HistorieRefresh(), Refresh("13;0", false));
                // Every refresh adds a memo row, so Last() picks the row of this run.
                Assert.Contains("Perioden: 2026001, 2026002;", conn.Query<string>("SELECT Memo FROM abaVerpackVerordnungAusfuehrungsZeiten").Last());
                Assert.Equal(1, conn.QuerySingle<int>("SELECT COUNT(*) FROM abaVerpackVerordnungRecalc"));

                // Refreshing month 2 alone must keep the 2026001 row built by the previous run.
                RunMacro(man, new HistorieRefresh(), Refresh("2", false));
                Assert.Equal(1, conn.QuerySingle<int>("SELECT COUNT(*) FROM abaVerpackVerordnungRecalc WHERE Periode = 2026001"));

                // Flagging customer account D10000 with -1 removes its document from the rebuild,
                // which leaves month 1 with no rows.
                conn.Execute("UPDATE ELBELORKontokorrent SET USER_OhneVerpackungStatistikmengen = -1 WHERE Kto = 'D10000'");
                RunMacro(man, new HistorieRefresh(), Refresh("1", false));
                Assert.Equal(0, conn.QuerySingle<int>("SELECT COUNT(*) FROM abaVerpackVerordnungRecalc"));

                // The flag is reset on all accounts before the document-type setting is varied.
                conn.Execute("UPDATE ELBELORKontokorrent SET USER_OhneVerpackungStatistikmengen = 0");
                // With only 'VFA' in the company setting, the seeded document is not found; adding
                // 'VRE' in a comma-separated list brings its row back.
                conn.Execute("UPDATE ELBELORMandanten SET Wert = 'VFA' WHERE Eigenschaft = 250207104");
                RunMacro(man, new HistorieRefresh(), Refresh("1", false));
                Assert.Equal(0, conn.QuerySingle<int>("SELECT COUNT(*) FROM abaVerpackVerordnungRecalc"));

                conn.Execute("UPDATE ELBELORMandanten SET Wert = 'VFA, VRE' WHERE Eigenschaft = 250207104");
                RunMacro(man, new HistorieRefresh(), Refresh("1", false));
                Assert.Equal(1, conn.QuerySingle<int>("SELECT COUNT(*) FROM abaVerpackVerordnungRecalc"));
                // Going back to 'VFA' and refreshing empties the queue again, so the zero checked
                // after the restore call cannot come from earlier rows.
                conn.Execute("UPDATE ELBELORMandanten SET Wert = 'VFA' WHERE Eigenschaft = 250207104");
                RunMacro(man, new HistorieRefresh(), Refresh("1", false));

                // The call with capture type 4100 for period 2026001 adds nothing to the emptied
                // queue.
                new VerpackVerordnungRecalcManager(man).RestoreRecalcItems(new[] { 2026001 }, null, 0, 4100, 2026);
                Assert.Equal(0, conn.QuerySingle<int>("SELECT COUNT(*) FROM abaVerpackVerordnungRecalc"));
            }
        }

        // Rule of the history: an article without an ingredient (neither its own nor through a group) is marked processed
        // with a warning and gets no ingredient rows.
        [Fact]
        public void History_without_valid_ingredient_warns()
        {
            using (var man = VpvDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                // Removing both the direct article-ingredient links and the group links leaves the
                // article with no ingredient at all.
                conn.Execute("DELETE FROM abaVerpackVerordnungInhaltsstoffeArtikel");
                conn.Execute("DELETE FROM abaVerpackVerordnungGruppenArtikel");
                RunMacro(man, new HistorieExecute(), new NamedParameters());

                // The row is still set to processed, and the warning is stored on the queue row
                // with the text spelled exactly as the code writes it.
                var recalc = conn.QuerySingle("SELECT VerarbeitetStatus, Warnung FROM abaVerpackVerordnungRecalc");
                Assert.Equal(1L, (long)recalc.VerarbeitetStatus);
                Assert.Equal("Keine gültigen Inhaltstoffe gefunden.", (string)recalc.Warnung);
                Assert.Equal(0, conn.QuerySingle<int>("SELECT COUNT(*) FROM abaVerpackVerordnungHistorieInhaltsstoffe"));
            }
        }
    }
}
