using System;
using System.Diagnostics;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper
{
    /// <summary>
    /// Tracelog helperclass
    /// </summary>
    public static class TraceLog
    {
        private static readonly object LockObject = new object();

        /// <summary>
        /// Singleton logger
        /// </summary>
        private static Renlarex.Core.Logging.ILogger _logger;

        /// <summary>
        /// Logger
        /// </summary>
        public static Renlarex.Core.Logging.ILogger Logger
        {
            get
            {
                lock(LockObject)
                {
                    // The lock makes creation and reads of _logger atomic, so concurrent first
                    // calls all get one logger instead of each creating one; every access still
                    // takes the lock.
                    return _logger ?? (_logger = Renlarex.Core.Logging.LogManager.GetLogger(
                                          "belnetor",
                                          "Sage100.Wawi.ErwKundLiefPflege"));
                }
            }
        }


        /// <summary>
        /// Loggt eine Verbose-Meldung
        /// </summary>
        /// <param name="message">Message</param>
        /// <param name="args">Parameter</param>
        public static void LogVerbose(string message, params object[] args)
        {
            // String.Format throws if message is null or a placeholder index exceeds args; with no
            // args, braces in message must be doubled.
            TraceLog.Logger.Verbose(String.Format(message, args));
        }

        /// <summary>
        /// Loggt eine Exception
        /// </summary>
        /// <param name="ex">Exception</param>
        public static void LogException(Exception ex)
        {
            // Message and stack trace are joined by comma, newline, comma; ex must not be null.
            Logger.Error(ex.Message + "," + Environment.NewLine + "," + ex.StackTrace);
        }


        /// <summary>
        /// Loggt eine Message aus Messzeitpunkt+Measurement
        /// </summary>
        public static void LogTime(string measurement, long start)
        {
            // start is passed through unchanged; its unit and clock are defined by
            // ILogger.LogTime.
            Logger.LogTime(measurement, start);
        }
   }
}
