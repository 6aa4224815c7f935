using Renlarex.Core.Logging;
using System;
using System.Reflection;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper
{
    /// <summary>
    /// Shared logger for all macros and data services of this assembly, created once on first use.
    /// </summary>
    public static class TraceLog
    {
        private static readonly object LockObject = new object();
        private static ILogger _logger;

        /// <summary>
        /// Holt den Anwendungstitel aus der Assembly
        /// </summary>
        /// <returns>Den Titel der aktuellen Anwendung</returns>
        private static string GetApplicationTitle()
        {
            // Ruft den AssemblyTitle-Attribut aus der ausgeführten Assembly ab
            AssemblyTitleAttribute titleAttribute = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyTitleAttribute), false);
            // Überprüft, ob ein Titelattribut vorhanden ist und wenn ja, gibt den Titel aus, ansonsten gibt "Unknown Title" aus
            return titleAttribute?.Title ?? "Unknown Title";
        }

        /// <summary>
        /// Holt den Namen der Assembly
        /// </summary>
        /// <returns>Den Namen der aktuellen Assembly</returns>
        private static string GetAssemblyName()
        {
            // Gibt den Namen der ausgeführten Assembly zurück
            return Assembly.GetExecutingAssembly().GetName().Name;
        }

        public static ILogger Logger
        {
            get
            {
                // The lock makes creation happen once even when several threads ask for the logger
                // at the same time.
                lock (LockObject)
                {
                    if (_logger == null)
                    {
                        // Hole den Anwendungstitel aus der Assembly
                        string applicationTitle = GetApplicationTitle();
                        // Hole den Namen der ausführenden Assembly
                        string assemblyName = GetAssemblyName();

                        // Erstelle den Lognamen aus den Assembly Teilen (falls punktgetrennt);
                        string[] lognames = assemblyName.Split('.');
                        // A dotted assembly name is split at its first dot into category and
                        // detail, e.g. "A.B.C" gives category "A" and detail "B.C".
                        if (lognames.Length > 1)
                        {
                            string category = lognames[0];
                            string categoryDetail = string.Empty;
                            // Guards a name ending in a dot after the first part, where Substring
                            // would have nothing left to read.
                            if (assemblyName.Length > category.Length + 1)
                                categoryDetail = assemblyName.Substring(category.Length + 1);
                            _logger = LogManager.GetLogger(category, categoryDetail);
                        }
                        else
                            _logger = LogManager.GetLogger(assemblyName, "");
                    }
                    return _logger;
                }
            }
        }

        public static void LogVerbose(string message) => Logger.Verbose(message);
        public static void LogError(string message) => Logger.Error(message);

        public static void LogException(Exception ex)
        {           
            // Logs message and stack trace as one error entry; inner exceptions are not included.
            Logger.Error($"{ex.Message},{Environment.NewLine},{ex.StackTrace}");
        }
    }
}
