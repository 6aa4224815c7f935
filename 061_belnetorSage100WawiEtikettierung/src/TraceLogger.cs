using Renlarex.Core.Logging;
using System;

namespace belnetor.Sage100.Wawi.Etikettierung
{
    internal static class TraceLogger
    {
        /// <summary>
        /// Guards the lazy creation of _logger so concurrent first calls create only one logger
        /// instance.
        /// </summary>
        private static readonly object LockObject = new object();

        private static ILogger _logger = null;
        internal static ILogger Logger
        {
            get
            {
                // Every read takes the lock, even after _logger is set, so each log call pays one
                // lock acquisition.
                lock (LockObject)
                {
                    if (_logger == null)
                        _logger = LogManager.GetLogger("belnetor.Sage100.Wawi.Etikettierung.GARRITIX", "TraceLogger");
                    return _logger;
                }
            }
        }

        /// <summary>Logs the verbose.</summary>
        /// <param name="message">The message.</param>
        /// <param name="args">The arguments.</param>
        public static void LogVerbose(string message, params object[] args)
        {
            // string.Format throws FormatException if message has placeholders beyond args, and
            // ArgumentNullException if message is null.
            Logger.Verbose(string.Format(message, args));
        }

        /// <summary>Logs the information.</summary>
        /// <param name="message">The message.</param>
        /// <param name="args">The arguments.</param>
        public static void LogInformation(string message, params object[] args)
        {
            Logger.Information(string.Format(message, args));
        }

        /// <summary>Logs the warning.</summary>
        /// <param name="message">The message.</param>
        /// <param name="args">The arguments.</param>
        public static void LogWarning(string message, params object[] args)
        {
            Logger.Warning(string.Format(message, args));
        }

        /// <summary>Logs the error.</summary>
        /// <param name="message">The message.</param>
        /// <param name="args">The arguments.</param>
        public static void LogError(string message, params object[] args)
        {
            Logger.LogError(string.Format(message, args));
        }

        /// <summary>Logs the exception.</summary>
        /// <param name="ex">The ex.</param>
        public static void LogException(Exception ex)
        {
            // The format puts a comma on both sides of the newline, so the text reads "Message,",
            // newline, ",StackTrace". A null ex throws NullReferenceException here.
            Logger.Error(string.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace));
        }

        /// <summary>
        /// start is passed unchanged to Logger.LogTime.
        /// </summary>
        public static void LogTime(string measurement, long start)
        {
            Logger.LogTime(measurement, start);
        }
    }
}
