/*
 * Provides one lazily created logger for the assembly and a helper that writes exceptions to it.
 * The Logger getter builds the logger on first use from the executing assembly's name and returns
 * that same instance on every later call.
 */
using System;
using System.Collections.Concurrent;

using Renlarex.Core.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Helper
{
    public static class TraceLog
    {
        #region private fields

        private static readonly Object LockObject = new Object();
        private static ILogger _logger = null;

        #endregion


        #region Private Methods

        private static string GetApplicationTitle()
        {
            var title = (System.Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly(), typeof(System.Reflection.AssemblyTitleAttribute), false) as System.Reflection.AssemblyTitleAttribute)?.Title ?? "Unknown Title";
            return title;
        }

        private static string GetAssemblyName()
        {
            var name = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name;
            return name;
        }

        public static ILogger Logger
        {
            get
            {
                // The lock makes concurrent first calls create only one logger, because the null
                // check and the assignment happen together.
                lock (LockObject)
                {
                    if (_logger == null)
                    {
                        var appTitle = GetApplicationTitle();
                        var assemblyName = GetAssemblyName();
                        // For an assembly named A.B.C, the first segment A becomes the application
                        // name and the remainder B.C the path; a name without dots uses the whole
                        // name with an empty path.
                        var strings = assemblyName.Split('.');
                        if (strings.Length > 1)
                        {
                            string appName = strings[0];
                            string appPath = string.Empty;
                            if (assemblyName.Length > appName.Length + 1)
                                appPath = assemblyName.Substring(appName.Length + 1);
                            _logger = LogManager.GetLogger(appName, appPath);
                        }
                        else
                            _logger = LogManager.GetLogger(assemblyName, "");
                    }
                    return _logger;
                }
            }
        }

        /// <summary>
        /// Logs the exception.
        /// </summary>
        /// <param name="ex">The ex.</param>
        public static void LogException(Exception ex)
        {
            // The message and stack trace are joined by a comma, a line break and a second comma;
            // ex must not be null.
            Logger.Error(ex.Message + "," + Environment.NewLine + "," + ex.StackTrace);
        }

        #endregion
    }
}
