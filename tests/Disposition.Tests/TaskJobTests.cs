using System;
using System.Linq;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Xunit;

namespace Disposition.Tests
{
    public class TaskJobTests
    {
        // TASK-03: the scheduled data preparation (005 DispositionDispoJob -> 003 DisModel.Execute) logs its start and
        // runs up to the code's own check when it bulk-copies abaDisArtikel: the stand-in connection is no SqlConnection.
        [Fact]
        public void DispositionDispoJob_RunsUpToBulkCopyCheck()
        {
            var catalog = new TaskHandlerCatalog();
            catalog.Add(typeof(belnetor.GeplanteAufgaben.Disposition.DisModel).Assembly);
            Assert.NotNull(catalog["DispositionDispoJob"]);
            using (var man = DispoDatabase.Open())
            {
                var ex = Record.Exception(() => catalog.Run("DispositionDispoJob", "IndexReorganize:=0", man, man.Id,
                    man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null));
                var conn = man.MainDevice.RealConnection();
                Assert.IsType<NotSupportedException>(ex);
                Assert.Equal("Only SqlConnection Supported", ex.Message);
                Assert.Equal(new[] { "Start", "Fehler" },
                    conn.Query<string>("select Status from abaGeplanteAufgabenLog where TaskKey = 'DispositionDispoJob' order by ID"));
            }
        }

        // TASK-03: a run that failed gives the company's lock back, so the next run (another session, the first still
        // open) prepares again instead of skipping.
        [Fact]
        public void DispositionDispoJob_RunsAgainAfterFailedRun()
        {
            var catalog = new TaskHandlerCatalog();
            catalog.Add(typeof(belnetor.GeplanteAufgaben.Disposition.DisModel).Assembly);
            var file = DispoDatabase.NewFile();
            using (var first = DispoDatabase.Open(file))
            using (var second = DispoDatabase.Open(file))
            {
                Assert.IsType<NotSupportedException>(Record.Exception(() => catalog.Run("DispositionDispoJob", "IndexReorganize:=0", first, first.Id,
                    first.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null)));
                var ex = Record.Exception(() => catalog.Run("DispositionDispoJob", "IndexReorganize:=0", second, second.Id,
                    second.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null));
                Assert.IsType<NotSupportedException>(ex);
            }
        }
    }
}
