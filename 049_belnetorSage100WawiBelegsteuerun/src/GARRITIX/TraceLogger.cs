/*
 * Gives the assembly one shared logger, created on first use, behind static helpers that format a
 * message with string.Format and send it at the matching severity. Exceptions are logged as error
 * text, and timing calls are passed straight to the logger.
 */
namespace belnetor.Sage100.Wawi.Belegsteuerung.GARRITIX
{
    using System;
    using Renlarex.Core.Logging;
    internal static class TraceLogger
    {
        private static readonly object LockObject = new object();
        private static ILogger _logger;
        internal static ILogger Logger
        {
            get
            {
                // The lock ensures racing first callers create only one logger; every later read
                // still takes the lock.
                lock (LockObject)
                    return _logger ?? (_logger = LogManager.GetLogger("belnetor.Sage100.Wawi.Belegsteuerung.GARRITIX", "TraceLogger"));
            }
        }
        /// <summary>
        /// A message is always run through string.Format, even with no args, so literal braces must
        /// be written as {{ and }}.
        /// </summary>
        public static void LogVerbose(string message, params object[] args) =>
            Logger.Verbose(string.Format(message, args));
        public static void LogInformation(string message, params object[] args) =>
            Logger.Information(string.Format(message, args));
        public static void LogWarning(string message, params object[] args) =>
            Logger.Warning(string.Format(message, args));
        public static void LogError(string message, params object[] args) =>
            Logger.Error(string.Format(message, args));
        /// <summary>
        /// The three parts are joined by commas, so the output reads message, then a comma, a
        /// newline, a comma, and the stack trace.
        /// </summary>
        public static void LogException(Exception ex) =>
            Logger.Error(string.Format("{0},{1},{2}", (object)ex.Message, (object)Environment.NewLine, (object)ex.StackTrace));
        public static void LogTime(string measurement, long start)
        {
            var logger = Logger;
            logger.LogTime(measurement, start);
        }
    }
}
