/*
 * Tests the task framework with three handlers declared here. A catalog built from this test
 * assembly finds the handlers by their attribute keys, runs one of them against a log table made
 * by LogDb, and the tests read back the rows it wrote. StepsHandler reports three times and keeps
 * the Mandant object it was given in a static field. FailingHandler reports once and then throws.
 * DisabledHandler inherits StepsHandler's Execute but is switched off by its attribute. The tests
 * check the order of the log rows and their step counts, that an error is logged and then
 * rethrown, that a disabled key is not offered, and that a parameter lookup matches whole keys.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Shared.FromSage;
using Dapper;
using SqlServerStandIn;
using Xunit;

namespace GeplanteAufgaben.Tests
{
    [TaskHandlerArtibute(true, "TestSteps", "Test: Schritte")]
    public class StepsHandler : TaskHandlerWithDBLoggerBase
    {
        /// <summary>
        /// Static, so the test can see after Run returns which object the catalog handed in as the
        /// Mandant. It keeps the value of the most recent run.
        /// </summary>
        public static object SeenMan;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            SeenMan = _man;
            // Starts at step 0 of 3, with the task's parameter as its message. The three reports
            // then log steps 0, 1 and 3, because Increment moves one step and setting Step to
            // Steps jumps to the end. The log test expects exactly this.
            var r = new TaskExecutionProgressReport(_task, _task.Parameter, 3);
            progress.Report(r);
            r.Increment();
            progress.Report(r);
            r.Step = r.Steps;
            progress.Report(r);
        }
    }

    [TaskHandlerArtibute(true, "TestFehler", "Test: Fehler")]
    public class FailingHandler : TaskHandlerWithDBLoggerBase
    {
        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            // This report becomes the single Fortschritt row between Start and Fehler, even though
            // the test passes no progress of its own.
            progress.Report(new TaskExecutionProgressReport(_task, "vorher"));
            throw new InvalidOperationException("kaputt");
        }
    }

    /// <summary>
    /// The false first argument switches the handler off. The catalog's indexer returns null for
    /// TestAus although the class inherits a working Execute.
    /// </summary>
    [TaskHandlerArtibute(false, "TestAus", "Test: abgeschaltet")]
    public class DisabledHandler : StepsHandler
    {
    }

    public class FrameworkTests
    {
        /// <summary>
        /// Builds the log table on a new open connection. The script is split at lines that hold
        /// nothing but GO, because GO separates batches for client tools and is not itself SQL.
        /// Blank pieces are dropped so that no empty command is executed.
        /// </summary>
        internal static IDbConnection LogDb()
        {
            var conn = new TSqlConnection();
            conn.Open();
            var script = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "abaGeplanteAufgabenLog.sql"));
            foreach (var batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline).Where(b => b.Trim().Length > 0))
                conn.Execute(batch);
            return conn;
        }

        /// <summary>
        /// Dapper fills these properties by matching column names from SELECT *. Columns that have
        /// no property here are ignored.
        /// </summary>
        private class Row
        {
            public string LaufId { get; set; }
            public short Mandant { get; set; }
            public string TaskKey { get; set; }
            public string Status { get; set; }
            public string Meldung { get; set; }
            public int Step { get; set; }
            public int Steps { get; set; }
        }

        private static TaskHandlerCatalog Catalog()
        {
            var catalog = new TaskHandlerCatalog();
            // Scans this test assembly, so the handlers above are found by the keys in their
            // attributes.
            catalog.Add(typeof(FrameworkTests).Assembly);
            return catalog;
        }

        [Fact]
        public void Run_logs_start_each_report_with_its_step_and_the_end()
        {
            using (var db = LogDb())
            {
                // A plain object serves as the Mandant. The handler only stores it, so the test
                // checks identity with Assert.Same.
                var man = new object();
                var reported = 0;
                // Mandant number 7 must appear on every log row. The counter counts the reports,
                // which this Progress passes on synchronously.
                var task = Catalog().Run("TestSteps", "A:=1", man, 7, db, CancellationToken.None,
                                         new Progress(r => reported++));

                Assert.Same(man, StepsHandler.SeenMan);
                Assert.Equal("Test: Schritte", task.Bezeichnung);
                Assert.Equal(3, reported);
                var rows = db.Query<Row>("SELECT * FROM abaGeplanteAufgabenLog ORDER BY ID").ToList();
                Assert.Equal(new[] { "Start", "Fortschritt", "Fortschritt", "Fortschritt", "Ende" }, rows.Select(r => r.Status));
                Assert.Equal(new[] { 0, 0, 1, 3, 3 }, rows.Select(r => r.Step));
                Assert.Equal(new[] { 0, 3, 3, 3, 3 }, rows.Select(r => r.Steps));
                Assert.Equal("A:=1", rows[1].Meldung);
                // Every row of one run shares a single LaufId.
                Assert.Single(rows.Select(r => r.LaufId).Distinct());
                Assert.All(rows, r => Assert.Equal((short)7, r.Mandant));
                Assert.All(rows, r => Assert.Equal("TestSteps", r.TaskKey));
            }
        }

        [Fact]
        public void A_failing_task_logs_the_error_and_throws_it()
        {
            using (var db = LogDb())
            {
                // A null Mandant and a null progress are enough here. Run still logs the handler's
                // report, then Fehler, and rethrows the original exception.
                var ex = Assert.Throws<InvalidOperationException>(() =>
                    Catalog().Run("TestFehler", "", null, 1, db, CancellationToken.None, null));

                Assert.Equal("kaputt", ex.Message);
                var rows = db.Query<Row>("SELECT * FROM abaGeplanteAufgabenLog ORDER BY ID").ToList();
                Assert.Equal(new[] { "Start", "Fortschritt", "Fehler" }, rows.Select(r => r.Status));
                Assert.Contains("kaputt", rows[2].Meldung);
            }
        }

        [Fact]
        public void Catalog_offers_only_enabled_handlers_by_key()
        {
            var catalog = Catalog();

            Assert.Equal(typeof(StepsHandler), catalog["TestSteps"]);
            Assert.Null(catalog["TestAus"]);
            Assert.Throws<System.Collections.Generic.KeyNotFoundException>(() =>
                catalog.Run("TestAus", "", null, 1, null, CancellationToken.None, null));
        }

        [Fact]
        public void Parameters_are_read_by_their_whole_key()
        {
            // 006 reads ErrorResetMinutes and ErrorResetMinutesWait, TableView and TableViewDeleteSollbelegeVk from one string
            const string parameter = "ErrorResetMinutesWait:=7;ErrorResetMinutes:= 3;TableView:=vMde";

            // ErrorResetMinutes must not match ErrorResetMinutesWait, which comes first in the
            // string. The space after := is trimmed, which gives 3.
            Assert.Equal("3", parameter.GetParameter("ErrorResetMinutes", "0"));
            Assert.Equal("7", StringExpression.GetParameter(parameter, "ErrorResetMinutesWait", "5"));
            // A key that is absent from the string yields the default.
            Assert.Equal("0", parameter.GetParameter("SelectTopData", "0"));
        }

        /// <summary>Hands each report on synchronously (Progress&lt;T&gt; would post it to the thread pool).</summary>
        internal class Progress : IProgress<TaskExecutionProgressReport>
        {
            private readonly Action<TaskExecutionProgressReport> _report;
            public Progress(Action<TaskExecutionProgressReport> report) => _report = report;
            public void Report(TaskExecutionProgressReport value) => _report(value);
        }
    }
}
