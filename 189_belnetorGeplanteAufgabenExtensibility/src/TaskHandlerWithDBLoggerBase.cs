using System;
using System.Data;
using System.Threading;

namespace belnetor.GeplanteAufgaben.Extensibility
{
    /// <summary>
    /// Base of every task handler. Run hands the handler its company (_man), its task (_task) and
    /// the company's database connection (_conn), and writes the start, each progress report and
    /// the end or the error of the run into the task log table of that database.
    /// </summary>
    public abstract class TaskHandlerWithDBLoggerBase
    {
        protected object _man;
        protected TaskItem _task;
        protected IDbConnection _conn;

        public abstract void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress);

        public void Run(object man, TaskItem task, IDbConnection conn, CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            _man = man;
            _task = task;
            _conn = conn;

            var log = new TaskDBLogger(conn, task);
            log.Write(TaskDBLogger.StatusStart, task.Bezeichnung, 0, 0);
            TaskExecutionProgressReport last = null;
            var logged = new ProgressForwarder(r =>
            {
                last = r;
                log.Write(TaskDBLogger.StatusProgress, r.Message, r.Step, r.Steps);
                progress?.Report(r);
            });

            try
            {
                Execute(token, logged);
            }
            catch (Exception ex)
            {
                log.Write(TaskDBLogger.StatusError, ex.ToString(), last?.Step ?? 0, last?.Steps ?? 0);
                throw;
            }
            log.Write(TaskDBLogger.StatusEnd, task.Bezeichnung, last?.Step ?? 0, last?.Steps ?? 0);
        }

        /// <summary>
        /// Hands each report on at once, in the order the handler reports them.
        /// </summary>
        private class ProgressForwarder : IProgress<TaskExecutionProgressReport>
        {
            private readonly Action<TaskExecutionProgressReport> _report;

            public ProgressForwarder(Action<TaskExecutionProgressReport> report) => _report = report;

            public void Report(TaskExecutionProgressReport value) => _report(value);
        }
    }
}
