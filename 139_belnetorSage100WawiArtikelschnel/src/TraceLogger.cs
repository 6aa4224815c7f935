/*
 * Formats messages with string.Format and forwards them at the matching level to one shared
 * logger, which LogManager creates on first use and which is then reused for every call.
 */
using System;

using Renlarex.Core.Logging;
namespace belnetor.Sage100.Wawi.Artikelschnellerfassung
{
    internal static class TraceLogger
    {
        private static readonly Object LockObject = new Object();
        private static ILogger _logger;
        internal static ILogger Logger
        {
            get
            {
                // Taking the lock on each read means threads racing on first access still create
                // only one logger.
                lock (LockObject)
                {
                    // The logger is fetched only while _logger is null; later reads return the
                    // cached instance.
                    return _logger ?? (_logger = LogManager.GetLogger("belnetor.Sage100.Wawi.Historie.GARRITIX", "TraceLogger"));
                }
            }
        }


        public static void LogVerbose(string message, params object[] args)
        {
            // string.Format throws FormatException if the message names a placeholder index beyond
            // args; literal braces must be doubled.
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
            Logger.Error(string.Format(@"{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace));
        }


        /// <summary>
        /// The start value is passed through unchanged.
        /// </summary>
        public static void LogTime(string measurement, long start)
        {
            Logger.LogTime(measurement, start);
        }
    }
}
