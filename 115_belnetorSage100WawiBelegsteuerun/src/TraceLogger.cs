/*
 * Sends trace messages to one shared logger that is created on first use. The Logger property
 * builds it under a lock, and every log method goes through that property, so callers need no
 * setup step. The Verbose, Information, Warning and Error methods fill the message with
 * string.Format before passing it on.
 */
using System;
using Renlarex.Core.Logging;

namespace belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData
{
    /// <summary>
    ///     Die Klasse TraceLogger dient zum Logger für TraceErrors
    /// </summary>
    internal static class TraceLogger
    {
        // **************************************************************************
        #region { Static Members }

        // Singleton
        private static Renlarex.Core.Logging.ILogger _logger = null;
        /// <summary>
        /// The lock is taken on every read, not only the first, so two threads cannot both create a
        /// logger. The logger name is joined from nameof parts to
        /// "belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData", with "TraceLogger" as the second
        /// argument.
        /// </summary>
        internal static Renlarex.Core.Logging.ILogger Logger
        {
            get
            {
                lock (LockObject)
                {
                    return _logger ?? (_logger = Renlarex.Core.Logging.LogManager.GetLogger(nameof(belnetor) + "." + nameof(Sage100)
                                                                                                          + "." + nameof(Wawi) + "."
                                                                                                          + nameof(Belegsteuerung)
                                                                                                          + "." + nameof(RealTimeData),
                                                                                          nameof(TraceLogger)));
                }
            }
        }

        #endregion

        // **************************************************************************
        #region { Lock }

        private static readonly object LockObject = new object();

        #endregion

        // **************************************************************************
        #region { Methods }

        public static void LogVerbose(string message, params object[] args)
        {
            // string.Format throws a FormatException when the message holds a placeholder such as
            // {1} but only one argument is given. It also treats literal braces as placeholders,
            // so these must be written doubled.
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
            Logger.Error(string.Format(message, args));
        }

        public static void LogException(Exception ex)
        {
            // The format puts a comma on each side of the line break. A null ex throws here.
            Logger.Error(string.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace));
        }
        public static void LogTime(string measurement, long start)
        {
            // Both values go to the logger unchanged.
            Logger.LogTime(measurement, start);
        }
        #endregion
    }
}
