/*
 * Lazily creates one shared NLog logger the first time Logger is read, after running the
 * integration bootstrap. The logger is named after the executing assembly, minus its first dotted
 * segment. A double-checked lock on LockObject makes concurrent first reads create it only once.
 */
using System;
using System.Linq;
using System.Reflection;
using NLog;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Waage.Helpers
{
    public static class TraceLog
    {
        private static NLog.ILogger _logger;

        private static string GetApplicationTitle()
        {
            var titleAttribute = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(
                Assembly.GetExecutingAssembly(), typeof(AssemblyTitleAttribute), false);
            // Falls back to "Unknown Title" when the assembly carries no title attribute.
            return titleAttribute?.Title ?? "Unknown Title";
        }

        private static string GetAssemblyName()
        {
            return Assembly.GetExecutingAssembly().GetName().Name;
        }

        public static NLog.ILogger Logger
        {
            get
            {
                // Fast path: once assigned, reads skip the lock.
                if (_logger != null)
                    return _logger;

                lock (LockObject)
                {
                    // Re-checked because another thread may have finished setup while this one
                    // waited for the lock.
                    if (_logger != null)
                        return _logger;

                    // Runs before GetLogger so the logger is created after bootstrapping.
                    Bootstrap.BoostrapLogger();
                    var title = GetApplicationTitle();
                    var logIdentity = GetAssemblyName();

                    var namespaceSegments = logIdentity.Split('.');
                    if (namespaceSegments.Any())
                    {
                        var firstSegment = namespaceSegments[0];
                        // Drops the first segment and its dot, so "belnetor.Sage100.Wawi.Waage"
                        // becomes "Sage100.Wawi.Waage".
                        var rest = logIdentity.Substring(firstSegment.Length + 1);
                        _logger = LogManager.GetLogger(rest);
                    }
                    else
                    {
                        _logger = LogManager.GetLogger(logIdentity);
                    }
                    return _logger;
                }
            }
        }

        /// <summary>
        /// As a static initializer, this is set before the Logger getter first runs, even though it
        /// is declared last.
        /// </summary>
        private static readonly object LockObject = new object();
    }
}
