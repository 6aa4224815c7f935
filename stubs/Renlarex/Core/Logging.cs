// Stand-in for the Renlarex host: the host's logger (Renlarex.Core.Logging). Writes lines to the file named by
// RENLAREX_LOG (default: renlarex.log in the working directory) and keeps them in memory for the host runner.
using System;
using System.Collections.Generic;
using System.IO;

namespace Renlarex.Core.Logging
{
    public interface ILogger
    {
        void Verbose(string message, params object[] args);
        void Information(string message, params object[] args);
        void Warning(string message, params object[] args);
        void Error(string message, params object[] args);
        void Critical(string message, params object[] args);
        void LogTime(string measurement, long start);
        /// <summary>The older host's names of Error and Verbose (012 calls them).</summary>
        void LogError(string message, params object[] args);
        void LogVerbose(string message, params object[] args);
    }

    public static class LogManager
    {
        private static readonly object Lock = new object();
        public static readonly List<string> Lines = new List<string>();

        public static string LogFile => Environment.GetEnvironmentVariable("RENLAREX_LOG") ?? Path.Combine(Environment.CurrentDirectory, "renlarex.log");

        public static ILogger GetLogger(string group, string name) => new HostLogger(group, name);
        /// <summary>The logger of the calling add-in (group "belnetor", name the calling assembly).</summary>
        public static ILogger GetLogger() => new HostLogger("belnetor", System.Reflection.Assembly.GetCallingAssembly().GetName().Name);

        internal static void Write(string level, string group, string name, string message)
        {
            var line = string.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1,-11} {2}.{3} {4}", DateTime.Now, level, group, name, message);
            lock (Lock)
            {
                Lines.Add(line);
                try { File.AppendAllText(LogFile, line + Environment.NewLine); }
                catch (IOException) { }
            }
        }

        private sealed class HostLogger : ILogger
        {
            private readonly string _group;
            private readonly string _name;
            public HostLogger(string group, string name) { _group = group; _name = name; }

            // The host passes args[0] as the source name when one is given.
            private string Name(object[] args) => args != null && args.Length > 0 && args[0] is string s && s.Length > 0 ? s : _name;
            public void Verbose(string message, params object[] args) => Write("Verbose", _group, Name(args), message);
            public void Information(string message, params object[] args) => Write("Information", _group, Name(args), message);
            public void Warning(string message, params object[] args) => Write("Warning", _group, Name(args), message);
            public void Error(string message, params object[] args) => Write("Error", _group, Name(args), message);
            public void Critical(string message, params object[] args) => Write("Critical", _group, Name(args), message);
            public void LogError(string message, params object[] args) => Error(message, args);
            public void LogVerbose(string message, params object[] args) => Verbose(message, args);
            public void LogTime(string measurement, long start)
            {
                var ms = (System.Diagnostics.Stopwatch.GetTimestamp() - start) * 1000 / System.Diagnostics.Stopwatch.Frequency;
                Write("Time", _group, _name, measurement + ": " + ms + " ms");
            }
        }
    }
}
