/*
 * Lazily creates a single shared NLog logger named after the executing assembly. The Logger
 * property uses double-checked locking on LockObject, so the logging bootstrap and the GetLogger
 * call run at most once even when several threads read the property for the first time together.
 * Later reads return the cached instance without taking the lock.
 */
using System;
using System.Linq;
using System.Reflection;
using NLog;

namespace belnetor.Sage100.Integration.Pps.Helper
{
    public static class TraceLog
    {
        /// <summary>
        /// Stays null until Logger is first read, and is assigned only while LockObject is held.
        /// </summary>
        private static ILogger _logger;
        private static readonly object LockObject = new object();

        private static string GetApplicationTitle()
        {
            // Reads the title from the executing assembly and falls back to "Unknown Title" when
            // no AssemblyTitleAttribute is present.
            return (Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(),
                       typeof(AssemblyTitleAttribute), false)
                       as AssemblyTitleAttribute)?.Title ??
                   "Unknown Title";
        }

        private static string GetAssemblyName()
        {
            return Assembly.GetExecutingAssembly()
                .GetName().Name;
        }

        public static ILogger Logger
        {
            get
            {
                if (_logger is not null)
                    return _logger;

                lock (LockObject)
                {
                    // The second check catches a thread that waited on the lock while another
                    // thread created the logger, so the logger is not built twice.
                    if (_logger is not null)
                        return _logger;

                    // Bootstrapping sits inside the lock after the second check, so it runs only
                    // once and always before the first GetLogger call.
                    Logging.Bootstrap.BoostrapLogger();

                    var title = GetApplicationTitle();
                    var fullName = GetAssemblyName();
                    var names = fullName.Split('.');
                    if (names.Any())
                    {
                        var first = names[0];
                        // The logger is named after the assembly name without its first
                        // dot-separated segment, so "belnetor.Sage100.Integration.Pps" yields
                        // "Sage100.Integration.Pps".
                        var rest = fullName.Substring(first.Length + 1);
                        _logger = LogManager.GetLogger(rest);
                    }
                    else
                        _logger = LogManager.GetLogger(fullName);

                    return _logger;
                }
            }
        }
    }
}
