using System;
using System.Collections.Generic;
using System.IO;
using belnetor.Sage100.Wawi.Mde.Jobs;
using Dapper;
using Renlarex.OfficeLine.Engine;
using RenlarexHost;
using Xunit;

namespace MdeFreigabe.Tests
{
    /// <summary>TASK-06 (key BelegfreigabeKommLager -> BelegfreigabeKommLagerJob) on mdefreigabe-seed.sql and
    /// mde-task-komm.sql (settings rows of abaMdeKommLagerEinstellungen).</summary>
    public class MdeTaskKommLagerTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "mdetaskkl-" + Guid.NewGuid().ToString("N"));

        public MdeTaskKommLagerTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        private Mandant Open() =>
            HostSession.Open(Path.Combine(_dir, "erp.db"), 1, new[]
            {
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "mdefreigabe-seed.sql"),
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "mde-task-komm.sql")
            });

        // TASK-06: settings row 1 (target store KOMM, by demand) refills the picking store for the released picking target
        // document of 4 pieces: one MDE target document of type KLF, tagged with the settings row.
        [Fact]
        public void Demand_of_the_released_picking_document_becomes_a_refill_target_document()
        {
            using (var man = Open())
            {
                var job = new BelegfreigabeKommLagerJob(man, new List<int> { 1 });
                job.Execute();

                Assert.Equal(0, job.Errors.NumberOfErrors);
                var pos = man.MainDevice.ConnectionAdoNet.RealConnection.QuerySingle(
                    "SELECT p.Artikelnummer, p.MengeBasis, p.LagerPlatzID, e.Wert FROM abaMdeBelege b JOIN abaMdeBelegePositionen p ON p.MdeBelID = b.MdeBelID " +
                    "JOIN abaMdeBelegeEigenschaften e ON e.MdeBelID = b.MdeBelID AND e.Eigenschaft = 'KommLagerId' WHERE b.MdeBelegkennzeichen = 'KLF' AND b.IstSollBeleg = -1");
                Assert.Equal("A-100", (string)pos.Artikelnummer);
                Assert.Equal(4m, Convert.ToDecimal(pos.MengeBasis));
                Assert.Equal(20L, Convert.ToInt64(pos.LagerPlatzID));
                Assert.Equal("1", (string)pos.Wert);
            }
        }

        // TASK-06: a settings row without a batch mode (NULL) refills as one without batch selection
        [Fact]
        public void Settings_without_batch_mode_still_refill()
        {
            using (var man = Open())
            {
                man.MainDevice.ConnectionAdoNet.RealConnection.Execute("UPDATE abaMdeKommLagerEinstellungen SET ChargenMhdModus = NULL WHERE Id = 1");
                var job = new BelegfreigabeKommLagerJob(man, new List<int> { 1 });
                job.Execute();

                Assert.Equal(0, job.Errors.NumberOfErrors);
                Assert.Equal(1L, man.MainDevice.ConnectionAdoNet.RealConnection.ExecuteScalar<long>(
                    "SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelegkennzeichen = 'KLF' AND IstSollBeleg = -1"));
            }
        }

        // TASK-06 (rule): the refill run of a settings row without a target store is refused by its check; the job queues
        // the error as a mail to the address of the row and reports it.
        [Fact]
        public void Settings_without_target_store_are_refused_and_mailed()
        {
            using (var man = Open())
            {
                var job = new BelegfreigabeKommLagerJob(man, new List<int> { 2 });
                job.Execute();

                Assert.Contains("Ziel-Standort, Ziel-Komm.-Zone, Ziellager oder Ziellagerplatz", job.Errors.GetDescriptionSummary());
                var mail = man.MainDevice.ConnectionAdoNet.RealConnection.QuerySingle("SELECT MailTo, MailSubject FROM abaMailVersand");
                Assert.Equal("lager@example.com", (string)mail.MailTo);
                Assert.Equal("Fehler bei Kommissionierlager füllen Datensatz: ohne Ziel (ID: 2)", (string)mail.MailSubject);
            }
        }
    }
}
