/*
 * Lazily creates one shared logger and writes exceptions to it as single error entries holding the
 * message and stack trace.
 */
using System;

namespace belnetor.Sage100.Wawi.Disposition.Helpers
{
    public static class TraceLogger
    {
        private static readonly object LockObject = new object();

        private static Renlarex.Core.Logging.ILogger _logger;
        internal static Renlarex.Core.Logging.ILogger Logger
        {
            get
            {
                // Every read takes the lock, so concurrent first calls create the logger only
                // once.
                lock (LockObject)
                {
                    return _logger ?? (_logger = Renlarex.Core.Logging.LogManager.GetLogger("belnetor", "belnetor.Sage100.Wawi.Disposition"));
                }
            }
        }

        public static void LogException(Exception ex)
        {
            // The format places a comma on each side of the line break.
            Logger.Error(string.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace));
        }
    }
}
