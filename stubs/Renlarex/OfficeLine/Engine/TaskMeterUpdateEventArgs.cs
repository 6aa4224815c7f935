// Stand-in for the Renlarex host: one step of a progress meter (Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs).
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class TaskMeterUpdateEventArgs : EventArgs
    {
        public TaskMeterUpdateEventArgs() { }
    }
}
