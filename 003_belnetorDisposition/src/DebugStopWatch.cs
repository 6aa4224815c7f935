/*
 * Times code sections in debug builds. Start, Stop and LogDuration carry Conditional("DEBUG"), so
 * the compiler drops their calls when DEBUG is undefined. The Stopwatch is created on first use.
 */
using NLog;
using System.Diagnostics;

namespace belnetor.Disposition
{
    public class DebugStopwatch
    {
        private Stopwatch _stopWatch;
        private Stopwatch StopWatch
        {
            get
            {
                if (_stopWatch == null)
                    _stopWatch = new Stopwatch();

                return _stopWatch;
            }
        }

        [Conditional("DEBUG")]
        public void Start()
        {
            // Stop followed by Start resumes without resetting, so elapsed time accumulates over
            // repeated Start/Stop pairs.
            StopWatch.Stop();
            StopWatch.Start();
        }

        [Conditional("DEBUG")]
        public void Stop()
        {
            StopWatch.Stop();
        }

        public System.TimeSpan Elapsed { get; set; }

        [Conditional("DEBUG")]
        public void LogDuration(ILogger logger, string message)
        {
            logger.Debug($"{message} Duration: {StopWatch.ElapsedMilliseconds} ms.");
        }
    }


}
