/*
 * Provides one lazily created Renlarex logger for this assembly, plus helpers that format and log
 * messages. The logger's group is the first dot-separated part of the assembly name and its name
 * is the rest. Every message helper formats with String.Format only when args are given, then
 * strips braces before logging. LogException writes the message and stack trace at error level.
 */
using System;
using System.Linq;
using System.Reflection;
using Renlarex.Core.Logging;

namespace belnetor.Sage100.Integration.Logging
{
    public static class TraceLog
    {
        // Single logger instance per library
        private static ILogger _logger;
        /// <summary>
        /// Guards the lazy creation of _logger in Logger.
        /// </summary>
        private static readonly object LockObject = new Object();

        private static string GetApplicationTitle()
        {
            var attribute = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(),
                typeof(AssemblyTitleAttribute), false);
            // Falls back to "Unknown Title" when the assembly has no AssemblyTitleAttribute.
            return attribute?.Title ?? "Unknown Title";
        }

        private static string GetAssemblyName()
        {
            return Assembly.GetExecutingAssembly().GetName().Name;
        }

        public static ILogger Logger
        {
            get
            {
                // The lock is taken on every read, not only on creation, so each access to Logger
                // waits for it.
                lock (LockObject)
                {
                    if (_logger == null)
                    {
                        // set the name of the library as the logger group & resource name
                        var appName = GetApplicationTitle();
                        var assemblyName = GetAssemblyName();
                        var assemblyParts = assemblyName.Split('.');

                        if (assemblyParts.Any())
                        {
                            var group = assemblyParts[0];
                            // Example: "belnetor.Sage100.Integration" gives the group "belnetor"
                            // and the name "Sage100.Integration".
                            var asm = assemblyName.Substring(group.Length + 1);
                            _logger = LogManager.GetLogger(group, asm);
                        }
                        else
                            _logger = LogManager.GetLogger(assemblyName, "");
                    }
                    return _logger;
                }
            }
        }

        public static void LogVerbose(string message, params object[] args)
        {
            // The message is formatted with args first, then braces are stripped from the result.
            Logger.Verbose((args?.Length > 0 ? String.Format(message, args) : message).Replace("{", "").Replace("}", ""));
        }

        public static void LogWarning(string message, params object[] args)
        {
            // With args, "Beleg {0}" and 12 becomes "Beleg 12"; without args, "a {b}" is logged as
            // "a b". A message with braces and args must still be a valid format string, or
            // String.Format throws.
            Logger.Warning((args?.Length > 0 ? String.Format(message, args) : message).Replace("{", "").Replace("}", ""));
        }

        /// <summary>
        /// As an extension on string, it can be called as "text".LogError().
        /// </summary>
        public static void LogError(this string message, params object[] args)
        {
            Logger.Error((args?.Length > 0 ? String.Format(message, args) : message).Replace("{", "").Replace("}", ""));
        }

        public static void LogException(this Exception ex)
        {
            // Only the message has its braces stripped. The three parts are joined with commas
            // around a line break, giving "message," then a new line, then ",stack trace".
            Logger.Error(String.Format("{0},{1},{2}", ex.Message.Replace("{", "").Replace("}", ""), Environment.NewLine, ex.StackTrace));
        }

        public static void LogTime(string measurement, long start)
        {
            // The measurement name and start value are passed unchanged to the logger's LogTime.
            Logger.LogTime(measurement, start);
        }

    }
}
