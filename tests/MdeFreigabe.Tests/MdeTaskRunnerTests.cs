using System;
using System.Diagnostics;
using System.IO;
using Dapper;
using SqlServerStandIn;
using Xunit;

namespace MdeFreigabe.Tests
{
    /// <summary>TASK-09 started by the task runner itself (its own process, 006 beside it): the company is opened with the
    /// base add-on's handler, so the history header's booleans are stored as the ERP's -1.</summary>
    public class MdeTaskRunnerTests
    {
        [Fact]
        public void Runner_stores_the_processed_flag_as_minus_one()
        {
            var db = Path.Combine(Path.GetTempPath(), "mderunner-" + Guid.NewGuid().ToString("N") + ".db");
            var run = Process.Start(new ProcessStartInfo("mono", $"belnetor.GeplanteAufgaben.Runner.exe --db \"{db}\" --seed data/mdefreigabe-seed.sql run MdeBelegeHistorie Days:=90")
            { WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, UseShellExecute = false });
            run.WaitForExit();

            Assert.Equal(0, run.ExitCode);
            using (var conn = new TSqlConnection("Data Source=" + db))
                Assert.Equal(-1L, conn.ExecuteScalar<long>("SELECT IstVerarbeitet FROM abaMdeHistorieBelege WHERE MdeBelID = 2603020001"));
            File.Delete(db);
        }
    }
}
