// Stand-in for the Renlarex host: the arguments of a task's status-text event (Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs).
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class TaskStatusSetEventArgs : EventArgs
    {
        public TaskStatusSetEventArgs(string text) { Text = text; }

        public string Text { get; }
    }
}
