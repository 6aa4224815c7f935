/*
 * Carries one progress message of a task for display. Steps is fixed at construction, while Step
 * can be set or incremented as work advances. ToString adds the step counter only when a total is
 * known.
 */
namespace belnetor.GeplanteAufgaben.Extensibility
{
    /// <summary>
    /// Progress of a running task: a message and the step reached out of the total steps.
    /// </summary>
    public class TaskExecutionProgressReport
    {
        /// <summary>
        /// With no total given, ToString prints the message alone.
        /// </summary>
        public TaskExecutionProgressReport(TaskItem task, string message) : this(task, message, 0, 0)
        {
        }

        /// <summary>
        /// The third argument is the total; Step starts at 0.
        /// </summary>
        public TaskExecutionProgressReport(TaskItem task, string message, int steps) : this(task, message, steps, 0)
        {
        }

        public TaskExecutionProgressReport(TaskItem task, string message, int steps, int step)
        {
            Task = task;
            Message = message;
            Steps = steps;
            Step = step;
        }

        public TaskItem Task { get; }
        public string Message { get; }
        public int Steps { get; }
        public int Step { get; set; }

        public void Increment()
        {
            Step++;
        }

        public override string ToString()
        {
            // For example, Message "Export" with Step 3 and Steps 10 gives "Export (3/10)"; with
            // Steps 0 it gives "Export".
            return Steps > 0 ? $"{Message} ({Step}/{Steps})" : Message;
        }
    }
}
