/*
 * Logs one run of a task as rows in abaGeplanteAufgabenLog on the given connection. Each Write
 * inserts one row at once, stamped with the task's Mandant, Key and Parameter, the local time, and
 * a status. The LaufId is created once in the constructor, so one instance is one run and a new
 * run needs a new logger.
 */
using System;
using System.Data;
using Dapper;

namespace belnetor.GeplanteAufgaben.Extensibility
{
    /// <summary>
    /// Writes the rows of one task run into abaGeplanteAufgabenLog (sql/abaGeplanteAufgabenLog.sql).
    /// All rows of a run share the run id.
    /// </summary>
    public class TaskDBLogger
    {
        /// <summary>
        /// These German words are written as they stand into the Status column.
        /// </summary>
        public const string StatusStart = "Start";
        public const string StatusProgress = "Fortschritt";
        public const string StatusEnd = "Ende";
        public const string StatusError = "Fehler";

        private readonly IDbConnection _conn;
        private readonly TaskItem _task;

        public TaskDBLogger(IDbConnection conn, TaskItem task)
        {
            _conn = conn;
            _task = task;
            LaufId = Guid.NewGuid().ToString();
        }

        public string LaufId { get; }

        public void Write(string status, string meldung, int step, int steps)
        {
            // Nothing is buffered. Every call is a separate insert, and no transaction is passed
            // to it.
            _conn.Execute("INSERT INTO abaGeplanteAufgabenLog (LaufId, Mandant, TaskKey, Parameter, Zeitpunkt, Status, Meldung, Step, Steps)"
                          + " VALUES (@LaufId, @Mandant, @TaskKey, @Parameter, @Zeitpunkt, @Status, @Meldung, @Step, @Steps)",
                new
                {
                    LaufId,
                    Mandant = _task.Mandant,
                    TaskKey = _task.Key,
                    Parameter = _task.Parameter,
                    Zeitpunkt = DateTime.Now,
                    Status = status,
                    Meldung = meldung,
                    Step = step,
                    Steps = steps
                });
        }
    }
}
