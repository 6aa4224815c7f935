/*
 * Provides one lazily created logger for the assembly, plus helpers that log exceptions, verbose
 * messages and errors through it. The logger's names come from the executing assembly's name.
 * Every access goes through a lock, so concurrent first calls create only one logger.
 */
using Renlarex.Core.Logging;
using System;
using System.Reflection;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
    public static class TraceLog
    {
        private static ILogger _logger;
        private static readonly object LockObject = new object();

        private static string GetApplicationTitle()
        {
            var titleAttribute = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(
                Assembly.GetExecutingAssembly(), typeof(AssemblyTitleAttribute), false);
            return titleAttribute?.Title ?? "Unknown Title";
        }

        private static string GetAssemblyName()
        {
            return Assembly.GetExecutingAssembly().GetName().Name;
        }

        public static ILogger Logger
        {
            get
            {
                lock (TraceLog.LockObject)
                {
                    if (TraceLog._logger == null)
                    {
                        var appl = GetApplicationTitle();
                        var assemblyName = GetAssemblyName();
                        // The assembly name is split at its first dot into an application part and
                        // the remainder. For example, "Alpha.Beta.Gamma" gives ("Alpha",
                        // "Beta.Gamma") and "Alpha." gives ("Alpha", ""). A name without a dot is
                        // used whole, with an empty second part.
                        var parts = assemblyName.Split('.');
                        if (parts.Length > 1)
                        {
                            var app = parts[0];
                            var assembly = string.Empty;
                            if (assemblyName.Length > app.Length + 1)
                                assembly = assemblyName.Substring(app.Length + 1);

                           TraceLog._logger = LogManager.GetLogger(app, assembly);
                        }
                        else
                        {
                            TraceLog._logger = LogManager.GetLogger(assemblyName, "");
                        }
                    }
                    return TraceLog._logger;
                }
            }
        }

        #region Common

        public static void LogException(Exception ex)
        {
            // The message and stack trace are written as one error entry, joined by commas around
            // a newline.
            TraceLog.Logger.Error($"{ex.Message},{Environment.NewLine},{ex.StackTrace}");
        }

        /// <summary>
        /// A null message is logged as an empty string rather than passed on as null.
        /// </summary>
        public static void LogVerbose(string message)
        {
            TraceLog.Logger.Verbose(message ?? "");
        }

        public static void LogError(string message)
        {
            TraceLog.Logger.Error(message ?? "");
        }
        #endregion
    }
}
