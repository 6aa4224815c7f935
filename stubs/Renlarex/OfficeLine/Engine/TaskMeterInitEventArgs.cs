// Stand-in for the Renlarex host: the start of a progress meter, text and number of steps
// (Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs).
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class TaskMeterInitEventArgs : EventArgs
    {
        public TaskMeterInitEventArgs(string text, int max)
        {
            Text = text;
            Max = max;
        }

        public string Text { get; }
        public int Max { get; }
    }
}
