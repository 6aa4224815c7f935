using System;
using System.IO;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.GeplanteAufgaben.Mde.Jobs;
using Dapper;
using Renlarex.OfficeLine.Engine;
using RenlarexHost;
using Xunit;

namespace MdeFreigabe.Tests
{
    /// <summary>TASK-12 (key VerarbeitungMdeRueckmeldungen) as the task runner starts it, on mdefreigabe-seed.sql and
    /// mde-task-rm.sql (production order 7001, capture user mde1).</summary>
    public class MdeTaskRueckmeldungenTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "mdetaskrm-" + Guid.NewGuid().ToString("N"));
        private readonly TaskHandlerCatalog _catalog = new TaskHandlerCatalog();

        public MdeTaskRueckmeldungenTests()
        {
            Directory.CreateDirectory(_dir);
            _catalog.Add(typeof(VerarbeitungMdeRueckmeldungen).Assembly);
        }

        public void Dispose() => Directory.Delete(_dir, true);

        private Mandant Open() =>
            HostSession.Open(Path.Combine(_dir, "erp.db"), 1, new[]
            {
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "mdefreigabe-seed.sql"),
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "mde-task-rm.sql")
            });

        private void Run(Mandant man, string parameter) =>
            _catalog.Run("VerarbeitungMdeRueckmeldungen", parameter, man, man.Id, man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null);

        // TASK-12: the queued feedback of order 7001 is refused by the licence of mobile capture in production (58) before
        // it is booked: the refusal is stored on it, no feedback reaches the ERP. The error reset (ErrorResetMinutes) runs
        // first and hands yesterday's failed feedback to the same run.
        [Fact]
        public void Feedback_is_refused_by_the_production_licence_after_the_error_reset()
        {
            using (var man = Open())
            {
                Run(man, "ErrorResetMinutes:=1440");

                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                foreach (var id in new[] { 2612180001L, 2612180002L })
                {
                    var rm = conn.QuerySingle("SELECT Status, MdeFehler, FARueckMeldungID FROM abaMdeRueckMeldungen WHERE MdeRueckMeldungID = @id", new { id });
                    Assert.Equal(1L, (long)rm.Status);
                    Assert.StartsWith("Für mobile Datenerfassung Produktion (58) ist keine Lizenz vorhanden.", (string)rm.MdeFehler);
                    Assert.Null(rm.FARueckMeldungID);
                }
                Assert.Equal(0, conn.ExecuteScalar<int>("SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen"));
            }
        }

        // Without ErrorResetMinutes a failed feedback keeps its error and is not taken again.
        [Fact]
        public void Failed_feedback_stays_without_the_error_reset()
        {
            using (var man = Open())
            {
                Run(man, "");

                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                Assert.Equal("Zeitüberschreitung", conn.ExecuteScalar<string>("SELECT MdeFehler FROM abaMdeRueckMeldungen WHERE MdeRueckMeldungID = 2612180002"));
            }
        }
    }
}
