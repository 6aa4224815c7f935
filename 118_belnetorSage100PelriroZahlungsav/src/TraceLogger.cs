/*
 * Gives this assembly one shared, lazily created Renlarex logger behind static helpers, each of
 * which formats its message and passes it on at a fixed level. Every helper reads the Logger
 * property, so the first call from any of them creates the logger.
 */
using System;
using Renlarex.Core.Logging;

namespace belnetor.Sage100.Pelriro.Zahlungsavis.RealTimeData
{
    internal static class TraceLogger
    {
        private static ILogger _logger;

        /// <summary>
        /// Guards the null check and assignment so threads that log at the same moment still end up
        /// with one logger instance.
        /// </summary>
        private static readonly object LockObject = new object();

        internal static ILogger Logger
        {
            get
            {
                lock (LockObject)
                {
                    // The lock is taken on every read, not only the first.
                    return _logger ?? (_logger =
                               LogManager.GetLogger("belnetor.Sage100.Wawi.Historie.RealTimeData",
                                   nameof(TraceLogger)));
                }
            }
        }

        public static void LogVerbose(string message, params object[] args)
        {
            // string.Format throws FormatException when the message names an index beyond args,
            // for example "{1}" with one argument, and so does every formatting helper here.
            Logger.Verbose(string.Format(message, args));
        }

        public static void LogInformation(string message, params object[] args)
        {
            Logger.Information(string.Format(message, args));
        }

        public static void LogWarning(string message, params object[] args)
        {
            Logger.Warning(string.Format(message, args));
        }

        public static void LogError(string message, params object[] args)
        {
            Logger.LogError(string.Format(message, args));
        }

        public static void LogException(Exception ex)
        {
            // The message and stack trace go into one error entry, separated by commas and a
            // newline.
            Logger.Error($"{ex.Message},{Environment.NewLine},{ex.StackTrace}");
        }

        public static void LogTime(string measurement, long start)
        {
            Logger.LogTime(measurement, start);
        }
    }
}
