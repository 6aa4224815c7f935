/*
 * Lazily builds a single NLog logger shared by all callers, running the logging bootstrap before
 * it. Double-checked locking on a private lock object keeps concurrent first calls from creating
 * it twice. The logger is named after the executing assembly with its first dot-separated segment
 * removed.
 */
using NLog;
using System;
using System.Linq;
using System.Reflection;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    public static class TraceLog
    {
        private static readonly object LockObject = new object();

        private static ILogger _logger;

        private static string GetAssemblyName()
        {
            return Assembly.GetExecutingAssembly().GetName().Name;
        }
        public static ILogger Logger
        {
            get
            {
                if (_logger != null)
                    return _logger;

                // Checked again inside the lock because another thread may have set the logger
                // while this one waited.
                lock (LockObject)
                {
                    if (_logger != null)
                        return _logger;

                    // Runs before GetLogger so that the new logger gets the bootstrapped
                    // configuration.
                    Bootstrap.BoostrapLogger();

                    var assemblyName = GetAssemblyName();

                    var assemblyNameParts = assemblyName.Split('.');
                    if (assemblyNameParts.Any())
                    {
                        var firstPart = assemblyNameParts[0];
                        // Drops the first segment and its dot, so an assembly named "X.Y.Z" gets a
                        // logger named "Y.Z".
                        var logPath = assemblyName.Substring(firstPart.Length + 1);

                        _logger = LogManager.GetLogger(logPath);
                    }
                    else
                    {
                        _logger = LogManager.GetLogger(assemblyName);
                    }

                    return _logger;
                }
            }
        }
    }
}
