using System;
using System.Reflection;
using System.Linq;
using Renlarex.Core.Logging;

namespace belnetor.Sage100.Wawi.Waage.RENROZO.Helper
{
    /// <summary>
    /// One logger shared by the whole add-on, created on first use and named after this assembly.
    /// </summary>
    public static class TraceLog
    {
        private static readonly object LockObject = new object();

        private static ILogger _logger;

        // Methode zum Abrufen des AssemblyTitle
        private static string GetApplicationTitle()
        {
            return Assembly.GetExecutingAssembly()
                           .GetCustomAttribute<AssemblyTitleAttribute>()?.Title ?? "Unknown Title";
        }

        // Methode zum Abrufen des Assemblynamen
        private static string GetAssemblyName()
        {
            // Hole den Assemblynamen der aktuellen Anwendung
            return Assembly.GetExecutingAssembly().GetName().Name; // Gibt den Assemblynamen zurück (ohne Pfad)
        }

        public static ILogger Logger
        {
            get
            {
                // Every read takes the lock, so two threads reaching the first call together
                // cannot each create a logger.
                lock (LockObject)
                {
                    if (_logger == null)
                    {
                        // Assembly- und Anwendungsinformationen für Logger initialisieren
                        string applicationTitle = GetApplicationTitle();

                        // Hole den Assemblynamen statt nur den Titel
                        string assemblyName = GetAssemblyName();

                        // Zerlege den Assemblynamen nach "."
                        string[] parts = assemblyName.Split('.');
                        if (parts.Any())
                        {
                            string applicationName = parts[0]; // Erster Wert
                            // The name is split at the first dot only. For example,
                            // "belnetor.Sage100.Wawi.Waage" gives the application name "belnetor"
                            // and the descriptor "Sage100.Wawi.Waage".
                            string descriptor = assemblyName.Substring(applicationName.Length + 1); // Rest ohne ersten Wert und den folgenden Punkt

                            _logger = LogManager.GetLogger(applicationName, descriptor);
                        }
                        else
                        {
                            _logger = LogManager.GetLogger(assemblyName, ""); // Fallback
                        }
                    }
                    return _logger;
                }
            }
        }

        public static void LogException(Exception ex)
        {
            // Writes the message, a comma, a line break, another comma, and then the stack trace.
            // Inner exceptions are not written.
            Logger.Error(ex.Message + "," + Environment.NewLine + "," + ex.StackTrace);
        }
    }
}
