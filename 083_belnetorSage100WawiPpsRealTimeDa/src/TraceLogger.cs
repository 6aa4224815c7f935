/*
 * Wraps one shared logger and forwards verbose, error, exception and timing messages to it. The
 * logger is created on first access under a lock, so concurrent first callers get the same
 * instance.
 */
using Renlarex.Core.Logging;
using System;

namespace belnetor.Sage100.Wawi.Pps.RealTimeData
{
    internal static class TraceLogger
    {
        static readonly object LockObject = new object();

        static ILogger _logger;
        internal static ILogger Logger
        {
            get
            {
                lock (LockObject)
                {
                    // Every read takes the lock, not only the first one that creates the logger.
                    return _logger ?? (_logger = LogManager.GetLogger("belnetor.Sage100.Wawi.Pps.RealTimeData", "TraceLogger"));
                }
            }
        }

        public static void LogVerbose(string message, params Object[] args)
        {
            // The message is formatted here, so its placeholders must match args or string.Format
            // throws a FormatException.
            Logger.Verbose(string.Format(message, args));
        }

        public static void LogError(string message, params Object[] args)
        {
            Logger.Error(string.Format(message, args));
        }

        public static void LogException(Exception ex)
        {
            // Only the outer exception's message and stack trace are logged, separated by commas
            // around a line break.
            Logger.Error($"{ex.Message},{Environment.NewLine},{ex.StackTrace}");
        }

        public static void LogTime(string measurement, long start)
        {
            Logger.LogTime(measurement, start);
        }
    }
}
