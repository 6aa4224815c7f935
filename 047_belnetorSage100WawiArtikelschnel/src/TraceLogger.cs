using Renlarex.Core.Logging;
using System;

namespace belnetor.Sage100.Wawi.Artikelschnellerfassung.RealTimeData
{
    /// <summary>
    /// Trace-Log-Handling
    /// </summary>
    internal static class TraceLogger
    {
        private static ILogger _logger;

        //singleton pattern to reduce overhead
        internal static ILogger Logger
        {
            get
            {
                // The lock makes concurrent first calls create only one logger; every later read
                // also takes the lock.
                lock (LockObject)
                {
                    // The logger is created on first access and reused by every log method
                    // afterwards.
                    return _logger ?? (_logger = LogManager.GetLogger("belnetor.Sage100.Wawi.Historie.RealTimeData", "TraceLogger"));
                }
            }
        }

        /// <summary>
        /// Static field initializers run before the type is first used, so the lock object exists
        /// before Logger is read.
        /// </summary>
        private static readonly object LockObject = new object();

        /// <summary>
        /// Schreibt ein verbose Log erfolgt nach internem Trace Flag
        /// </summary>
        /// <param name="message">Message</param>
        /// <param name="args">Parameter for message</param>
        public static void LogVerbose(string message, params object[] args)
        {
            // string.Format throws FormatException if a placeholder index exceeds args, or the
            // message has unescaped braces; literal braces must be written as "{{" and "}}".
            Logger.Verbose(string.Format(message, args));
        }

        /// <summary>
        /// Schreibt ein normales Log erfolgt nach internem Trace Flag
        /// </summary>
        /// <param name="message">Message</param>
        /// <param name="args">Parameter for message</param>
        public static void LogInformation(string message, params object[] args)
        {
            Logger.Information(string.Format(message, args));
        }

        /// <summary>
        /// Schreibt ein Warning Log erfolgt nach internem Trace Flag
        /// </summary>
        /// <param name="message">Message</param>
        /// <param name="args">Parameter for message</param>
        public static void LogWarning(string message, params object[] args)
        {
            Logger.Warning(string.Format(message, args));
        }

        /// <summary>
        /// Schreibt ein Error Log erfolgt nach internem Trace Flag
        /// </summary>
        /// <param name="message">Message</param>
        /// <param name="args">Parameter for message</param>
        public static void LogError(string message, params object[] args)
        {
            Logger.LogError(string.Format(message, args));
        }

        /// <summary>
        /// Schreibt ein Exception Log erfolgt nach internem Trace Flag
        /// </summary>
        /// <param name="ex">Exception</param>
        public static void LogException(Exception ex)
        {
            // The exception must not be null. The output is the message, a comma, a line break, a
            // comma, then the stack trace.
            Logger.Error(string.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace));
        }

        /// <summary>
        /// Schreibt ein Measurement Log erfolgt nach internem Trace Flag
        /// </summary>
        /// <param name="measurement">Was wurde dauert?</param>
        /// <param name="start">Tickcount vom Zeitpunkt des Beginns</param>
        public static void LogTime(string measurement, long start)
        {
            // start is the tick count taken when the measured operation began.
            Logger.LogTime(measurement, start);
        }
    }
}
