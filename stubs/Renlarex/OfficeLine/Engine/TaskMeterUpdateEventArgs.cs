// Stand-in for the Renlarex host: one step of a progress meter (Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs).
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class TaskMeterUpdateEventArgs : EventArgs
    {
        public TaskMeterUpdateEventArgs() { }
        /// <summary>Set by the receiver to ask the running task to stop (015 reads it after a meter step).</summary>
        public bool Cancel { get; set; }
    }
}
