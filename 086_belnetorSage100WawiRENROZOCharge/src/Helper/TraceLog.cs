/*
 * Gives the batch helpers one shared logger, created on first use from the executing assembly's
 * name. The part before the first dot becomes the logger category and the remainder becomes its
 * second argument. The log methods forward to that logger, and exceptions are written as a single
 * error entry.
 */
using Renlarex.Core.Logging;
using System;
using System.Reflection;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
    public static class TraceLog
    {
        private static ILogger _logger;
        private static readonly object LockObject = new object();

        public static ILogger Logger
        {
            get
            {
                // The lock makes the first caller create the logger exactly once even when threads
                // race. Later calls still take the lock and return the cached instance.
                lock (LockObject)
                {
                    if (_logger == null)
                    {
                        var applicationTitle = GetApplicationTitle();
                        var assemblyName = GetAssemblyName();


                        // The name is split at the first dot. For example "belnetor.Sage100.Wawi"
                        // gives the category "belnetor" and the rest "Sage100.Wawi".
                        var nameParts = assemblyName.Split('.');

                        if (nameParts.Length > 1)
                        {
                            var firstPart = nameParts[0];
                            var restOfName = string.Empty;
                            // This check avoids a Substring past the end. For "abc." the split
                            // gives two parts, but the length 4 is not greater than 3 + 1, so the
                            // rest stays empty.
                            if (assemblyName.Length > firstPart.Length + 1)
                                restOfName = assemblyName.Substring(firstPart.Length + 1);

                            _logger = LogManager.GetLogger(firstPart, restOfName);
                        }
                        else
                        {
                            // A name without any dot is used whole as the category, with an empty
                            // rest.
                            _logger = LogManager.GetLogger(assemblyName, "");
                        }
                    }

                    return _logger;
                }
            }
        }

        // the forms the batch helpers call (as 029's TraceLog)
        public static void LogVerbose(string message) { Logger.Verbose(message); }
        public static void LogWarning(string message) { Logger.Warning(message); }
        public static void LogError(string message) { Logger.Error(message); }

        public static void LogException(Exception ex)
        {
            // The message and stack trace are joined by a comma, a newline and a second comma into
            // one error entry.
            Logger.Error(ex.Message + ',' + Environment.NewLine + ',' + ex.StackTrace);
        }

        private static string GetApplicationTitle()
        {
            var assembly = Assembly.GetExecutingAssembly();
            var titleAttribute = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(assembly, typeof(AssemblyTitleAttribute), false);

            if (titleAttribute == null)
                return "Unknown Title";

            // The fallback covers both a missing title attribute and a null title.
            return titleAttribute.Title ?? "Unknown Title";
        }

        private static string GetAssemblyName()
        {
            return Assembly.GetExecutingAssembly().GetName().Name;
        }
    }
}
