// Stand-in for the Renlarex host: why a client command failed (Renlarex.Shared.ControlCenter.Controller.PartControls.RunCommandFailedEventArgs).
using System;

namespace Renlarex.Shared.ControlCenter.Controller.PartControls
{
    public class RunCommandFailedEventArgs : EventArgs
    {
        public RunCommandFailedEventArgs(Exception exception) { Exception = exception; }

        public Exception Exception { get; }
    }
}
