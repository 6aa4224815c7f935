// Stand-in for the Renlarex host: the arguments of Message.MeterInit/MeterUpdate/MeterRemove (Renlarex.OfficeLine.Wawi.Basic.MeterEventArgs):
// the meter text and the number of steps the job announced.
using System;

namespace Renlarex.OfficeLine.Wawi.Basic
{
    public class MeterEventArgs : EventArgs
    {
        public MeterEventArgs(string message, int maxSteps)
        {
            Message = message;
            MaxSteps = maxSteps;
        }

        public string Message { get; }
        public int MaxSteps { get; }
    }
}
