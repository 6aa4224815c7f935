/*
 * Builds SQLite-style company database files for tests and drives the host runner against them.
 * NewFile creates one seeded template per distinct seed list, caches it for the test run and hands
 * each caller a fresh copy. Open, Scalar and Run then work on that copy, and NewDir gives a
 * separate output folder. The template cache and the console redirection are both shared static
 * state, which the assembly-wide switch that disables parallel tests keeps from being hit
 * concurrently.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Rahmenvertrag.Tests
{
    /// <summary>Company databases (schema + seeds of data/, one template per seed set, copied per test) and runs of the host runner.</summary>
    public static class TestHost
    {
        /// <summary>
        /// Maps the joined seed list to the path of its template; it lives for the whole test run
        /// and is not locked.
        /// </summary>
        private static readonly Dictionary<string, string> Templates = new Dictionary<string, string>();

        public static string NewFile(params string[] seeds)
        {
            // The order of the seeds is part of the key, so ("a", "b") and ("b", "a") build two
            // separate templates.
            var key = string.Join("|", seeds);
            if (!Templates.TryGetValue(key, out var template))
            {
                template = Path.Combine(Path.GetTempPath(), "rv-template-" + Guid.NewGuid().ToString("N") + ".db");
                HostSession.CreateDatabase(template, 1, HostSession.DefaultUser);
                HostSession.Seed(template, seeds.Select(s => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s)));
                Templates[key] = template;
            }
            var file = Path.Combine(Path.GetTempPath(), "rv-" + Guid.NewGuid().ToString("N") + ".db");
            // Each test works on its own copy, so the cached template is never written to after
            // seeding.
            File.Copy(template, file);
            return file;
        }

        public static Mandant Open(string file, string user = HostSession.DefaultUser) => HostSession.Open(file, 1, null, user);

        /// <summary>RenlarexHost.Program.Main on the file; its console output.</summary>
        public static string Run(string file, params string[] args)
        {
            // Console output is captured by swapping Console.Out. The finally block restores it
            // even when Main throws; the exception then propagates and the captured text is lost.
            var old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            try
            {
                var rc = Program.Main(new[] { "--db", file }.Concat(args).ToArray());
                // The return code goes on the last line, so callers can assert on it together with
                // the output.
                sw.WriteLine("rc=" + rc);
            }
            finally
            {
                Console.SetOut(old);
                // the runner registers the plug-ins' handlers on every start
                Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear();
            }
            return sw.ToString();
        }

        public static T Scalar<T>(string file, string sql, object prms = null)
        {
            // The company is disposed as soon as the single value has been read.
            using (var man = Open(file))
                return man.MainDevice.QueryFirstOrDefault<T>(sql, prms);
        }

        public static string NewDir()
        {
            var dir = Path.Combine(Path.GetTempPath(), "rv-out-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }
    }
}
