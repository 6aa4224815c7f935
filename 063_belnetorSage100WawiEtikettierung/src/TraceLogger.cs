/*
 * A static logging facade for this namespace. It creates one logger under a fixed name and
 * "TraceLogger", on first use and under a lock, then formats messages and forwards them to the
 * matching log level.
 */
using System;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData {
    using System.Diagnostics;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Shared.Tools;
    using Renlarex.Core.Logging;

    internal static class TraceLogger {
        private static ILogger _logger;
        private static readonly object LockObject = new object();

        internal static ILogger Logger {
            get {
                lock (LockObject) {
                    // The null-coalescing assignment creates the logger on first access; later
                    // calls return the cached instance.
                    return _logger ?? (_logger = LogManager.GetLogger("belnetor.Sage100.Wawi.Etikettierung.RealTimeData", "TraceLogger"));
                }
            }
        }

        /// <summary>
        /// The message goes through string.Format even when args is empty, so literal braces in it
        /// must be written as {{ and }}.
        /// </summary>
        public static void LogVerbose(string message, params object[] args) {
            Logger.Verbose(string.Format(message, args));
        }

        public static void LogInformation(string message, params object[] args) {
            Logger.Information(string.Format(message, args));
        }

        public static void LogWarning(string message, params object[] args) {
            Logger.Warning(string.Format(message, args));
        }

        public static void LogError(string message, params object[] args) {
            Logger.LogError(string.Format(message, args));
        }

        public static void LogException(Exception ex) {
            // The same comma-and-newline layout as TraceLog.LogException.
            Logger.Error(string.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace));
        }

        /// <summary>
        /// The start value is passed through unchanged; the logger computes the timing itself.
        /// </summary>
        public static void LogTime(string measurement, long start) {
            Logger.LogTime(measurement, start);
        }
    }
}
