/*
 * Lazily creates a single logger named after the executing assembly, with a lock around its
 * creation, and writes exception text to it.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.Helper {
    using System;
    using System.Reflection;
    using Renlarex.Core.Logging;

    public static class TraceLog {
        private static readonly object LockObject = new object();
        private static ILogger _logger;

        /// <summary>
        /// Falls back to "Unknown Title" when the assembly has no AssemblyTitle attribute.
        /// </summary>
        private static string GetApplicationTitle() {
            var attributes = Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyTitleAttribute), false);

            var asstAttr = ((AssemblyTitleAttribute) attributes);
            return asstAttr?.Title ?? "Unknown Title";
        }

        private static string GetAssemblyName() {
            return Assembly.GetExecutingAssembly().GetName().Name;
        }

        public static ILogger Logger {
            get
            {
                // The lock makes concurrent first calls create only one logger; every later call
                // still takes the lock.
                lock (LockObject) {
                    if (_logger == null)
                    {
                        var asstTitle = GetApplicationTitle();
                        var asstName = GetAssemblyName();

                        // The first dot-separated segment becomes the first logger name and the
                        // rest the second: "a.b.c" gives ("a", "b.c"). A name ending at its first
                        // dot, such as "a.", yields ("a", ""). A name without dots goes to the
                        // else branch.
                        var Parts = asstName.Split('.');
                        if (Parts.Length > 1)
                        {
                            var strPart1 = Parts[0];
                            var strPart2 = string.Empty;
                            if (asstName.Length > (strPart1.Length + 1)) {
                                strPart2 = asstName.Substring(strPart1.Length + 1);
                            }
                            _logger = LogManager.GetLogger(strPart1, strPart2);
                        }
                        else
                        {
                            _logger = LogManager.GetLogger(asstName, "");
                        }
                    }

                    return _logger;
                }
            }
        }

        public static void LogException(Exception ex)
        {
            // The message and stack trace are written as message, comma, newline, comma, stack
            // trace.
            Logger.Error(ex.Message + "," + Environment.NewLine + "," + ex.StackTrace);
        }
    }
}
