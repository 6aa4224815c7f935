/*
 * Provides one shared logger for the assembly and a helper that writes an exception's message and
 * stack trace to it as an error. The logger is created on first access of Logger, under a lock so
 * concurrent first calls share a single instance. Its name comes from the executing assembly's
 * name: the part before the first dot becomes the application, and the rest becomes the area.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using Renlarex.Core.Logging;


namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper
{
    public static class TraceLog
    {
        private static readonly object LockObject = new object();
        private static ILogger _logger;

        private static string GetApplicationTitle()
        {
            return ((AssemblyTitleAttribute)Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyTitleAttribute), false))?.Title ?? "Unknown Title";
        }
        private static string GetAssemblyName()
        {
            return Assembly.GetExecutingAssembly().GetName().Name;
        }

        /// <summary>
        /// Lazily built and cached in _logger, so every later call returns the same instance. For
        /// an assembly name "A.B.C" this requests application "A" and area "B.C".
        /// </summary>
        public static ILogger Logger
        {
            get
            {
                lock (LockObject)
                {
                    if (_logger == null)
                    {
                        var programName = GetApplicationTitle();
                        var fullName = GetAssemblyName();
                        var splits = fullName.Split(new char[] { '.' });
                        if (splits.Length > 1)
                        {
                            var application = splits[0];
                            var area = string.Empty;
                            // Guards a name with a trailing dot: for "A." the splits are "A" and
                            // an empty string, and the area stays empty.
                            if (fullName.Length > application.Length + 1) area = fullName.Substring(application.Length + 1);
                            _logger = LogManager.GetLogger(application, area);
                        }
                        else
                        {
                            // A name without dots is used whole as the application, with an empty
                            // area.
                            _logger = LogManager.GetLogger(fullName, "");
                        }
                    }

                    return _logger;
                }
            }
        }

        public static void LogException(Exception ex)
        {
            // Message and stack trace are joined with commas around a line break, so they form one
            // error entry.
            Logger.Error(ex.Message + "," + Environment.NewLine + "," + ex.StackTrace);
        }
    }
}
