using Renlarex.Core.Logging;
using System;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData
{
    /// <summary>
    /// Provides logging helper methods for this component.
    /// </summary>
    internal static class TraceLogger
    {
        private static readonly object LockObject = new object();
        private static ILogger _logger;

        /// <summary>
        /// Gets the logger instance for this component (thread-safe).
        /// </summary>
        internal static ILogger Logger
        {
            get
            {
                lock (LockObject)
                {
                    // The logger is created on first use and cached, so every later call from any
                    // thread gets the same instance; the lock keeps two threads from both creating
                    // one.
                    return _logger ?? (_logger = LogManager.GetLogger(
                        "belnetor.Sage100.Wawi.Disposition.RealTimeData",
                        "TraceLogger"));
                }
            }
        }

        /// <summary>
        /// Logs a verbose message with optional format arguments.
        /// </summary>
        /// <param name="message">The message template.</param>
        /// <param name="args">Optional format arguments.</param>
        public static void LogVerbose(string message, params object[] args)
        {
            // Every message goes through string.Format even when no arguments are passed, so a
            // literal brace in the message must be doubled or the call throws FormatException.
            Logger.Verbose(string.Format(message, args));
        }

        /// <summary>
        /// Logs an informational message with optional format arguments.
        /// </summary>
        /// <param name="message">The message template.</param>
        /// <param name="args">Optional format arguments.</param>
        public static void LogInformation(string message, params object[] args)
        {
            Logger.Information(string.Format(message, args));
        }

        /// <summary>
        /// Logs a warning message with optional format arguments.
        /// </summary>
        /// <param name="message">The message template.</param>
        /// <param name="args">Optional format arguments.</param>
        public static void LogWarning(string message, params object[] args)
        {
            Logger.Warning(string.Format(message, args));
        }

        /// <summary>
        /// Logs an error message with optional format arguments.
        /// </summary>
        /// <param name="message">The message template.</param>
        /// <param name="args">Optional format arguments.</param>
        public static void LogError(string message, params object[] args)
        {
            // This goes through LogError rather than Error, unlike the other level methods, and
            // the text is formatted before it is passed on.
            Logger.LogError(string.Format(message, args));
        }

        /// <summary>
        /// Logs exception details including stack trace at Error level.
        /// </summary>
        /// <param name="ex">The exception to log.</param>
        public static void LogException(Exception ex)
        {
            // The output is the message, a line break and the stack trace, with commas between
            // them. An exception that was never thrown has a null stack trace, which adds nothing
            // here.
            Logger.Error($"{ex.Message},{Environment.NewLine},{ex.StackTrace}");
        }

        /// <summary>
        /// Logs a performance measurement using the logging extension method.
        /// </summary>
        /// <param name="measurement">The measurement name/label.</param>
        /// <param name="start">The start timestamp from the performance API.</param>
        public static void LogTime(string measurement, long start)
        {
            // The start value must come from the same performance timer that LogTime measures
            // against.
            Logger.LogTime(measurement, start);
        }
    }
}
