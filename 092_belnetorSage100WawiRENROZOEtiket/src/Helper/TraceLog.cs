/*
 * Provides one shared logger, created on first use, whose module and submodule come from the
 * executing assembly's name, and a helper that writes an exception as one error entry. The Logger
 * getter builds the instance under a lock and returns the cached one on later calls.
 */
using System;
using System.Reflection;
using Renlarex.Core.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.RealTimeData.Helper
{
    public static class TraceLog
    {
        /// <summary>
        /// Guards creation of _logger, so concurrent first calls create only one logger.
        /// </summary>
        private static readonly object LockObject = new object();
        private static ILogger _logger;
        private static string GetApplicationTitle()
        {
            return (Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyTitleAttribute), false) as AssemblyTitleAttribute)?.Title ?? "Unknown Title";
        }

        /// <summary>
        /// Gets the name of the assembly
        /// </summary>
        private static string GetAssemblyName()
        {
            return Assembly.GetExecutingAssembly().GetName().Name;
        }

        /// <summary>
        /// Gets the logger instance.
        /// </summary>
        public static ILogger Logger
        {
            get
            {
                lock (LockObject)
                {
                    if (_logger == null)
                    {
                        var title = GetApplicationTitle();
                        var subject = GetAssemblyName();
                        // For "A.B.C" the module is "A" and the submodule is "B.C"; a name without
                        // dots is used whole as the module.
                        var arrFullName = subject.Split('.');
                        if (arrFullName.Length > 1)
                        {
                            var module = arrFullName[0];
                            var submodule = string.Empty;
                            // For "A." the split has two parts but nothing follows the dot, so the
                            // submodule stays empty.
                            if (subject.Length > module.Length + 1)
                            {
                                submodule = subject.Substring(module.Length + 1);
                            }

                            _logger = LogManager.GetLogger(module, submodule);
                        }
                        else
                            _logger = LogManager.GetLogger(subject, "");
                    }

                    return _logger;
                }
            }
        }

        public static void LogException(Exception ex)
        {
            // Joins the message and stack trace with commas around a line break.
            Logger.Error(ex.Message + "," + Environment.NewLine + "," + ex.StackTrace);
        }
    }
}
