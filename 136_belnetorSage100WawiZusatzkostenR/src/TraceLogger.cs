/*
 * Routes trace output through one shared logger, created on first use and then reused. The level
 * methods format with string.Format before forwarding, while exception and timing calls pass
 * straight through.
 */
using System;
using Renlarex.Core.Logging;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData
{
    internal static class TraceLogger
    {
        private static readonly object LockObject = new object();

        private static ILogger _logger;

        internal static ILogger Logger
        {
            get
            {
                // Locking every read ensures concurrent first calls create only one logger.
                lock (LockObject)
                {
                    return _logger ?? (_logger = LogManager.GetLogger("belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData", "TraceLogger"));
                }
            }
        }

        public static void LogVerbose(string message, params object[] args)
        {
            // Literal braces need escaping as {{ }}, and placeholders beyond the supplied args
            // make string.Format throw.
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
            // Output reads message, comma, newline, comma, stack trace.
            Logger.Error($"{ex.Message},{Environment.NewLine},{ex.StackTrace}");
        }

        public static void LogTime(string measurement, long start)
        {
            Logger.LogTime(measurement, start);
        }
    }
}
