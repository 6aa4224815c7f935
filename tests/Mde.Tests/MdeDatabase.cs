/*
 * Builds one seeded company database as a temp template file on first use and gives each test a
 * fresh copy of it. Run starts the host's Program.Main on a file with the plug-in and returns the
 * captured console output. Open opens a file, or a new copy, as a Mandant, and Scalar reads one
 * value through its connection. With test parallelization disabled for the assembly, swapping the
 * process-wide Console.Out in Run does not mix output from other tests.
 */
using System;
using System.IO;
using System.Linq;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Mde.Tests
{
    /// <summary>A company database with the schema and data/mde-seed.sql, made once and copied for each test.</summary>
    public static class MdeDatabase
    {
        /// <summary>
        /// Lazy runs the factory only on first use of Value, and only once, so the schema and seed
        /// are built a single time for all tests.
        /// </summary>
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "mde-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "mde-seed.sql") });
            return file;
        });

        public static string NewFile()
        {
            var file = Path.Combine(Path.GetTempPath(), "mde-" + Guid.NewGuid().ToString("N") + ".db");
            // The GUID name keeps File.Copy, which does not overwrite, from hitting an existing
            // file, and each test writes only to its own copy.
            File.Copy(Template.Value, file);
            return file;
        }

        /// <summary>The host runner on the file with 074's plug-in (--db file --plugin 074 args); its output with "rc=n".</summary>
        public static string Run(string file, params string[] args)
        {
            var old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            try
            {
                var plugin = typeof(belnetor.Sage100.Wawi.Mde.GARRITIX.GarritixHandler).Assembly.Location;
                // The extra args follow --db and --plugin, and the runner's return code is written
                // as the last captured line.
                sw.WriteLine("rc=" + Program.Main(new[] { "--db", file, "--plugin", plugin }.Concat(args).ToArray()));
            }
            finally
            {
                // Restoring Console.Out in finally keeps later output going to the real console
                // even when Main throws.
                Console.SetOut(old);
                // the runner registers the plug-in's handler on every start
                Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear();
            }
            return sw.ToString();
        }

        /// <summary>
        /// Without a file, a new copy of the template is opened, with the same company number 1 and
        /// default user the template was created with.
        /// </summary>
        public static Mandant Open(string file = null) => HostSession.Open(file ?? NewFile(), 1, null, HostSession.DefaultUser);

        public static object Scalar(Mandant man, string sql)
        {
            using (var cmd = man.MainDevice.RealConnection.CreateCommand())
            {
                cmd.CommandText = sql;
                var v = cmd.ExecuteScalar();
                // DBNull becomes null, so callers can test directly for a missing value;
                // ExecuteScalar also returns null when the query yields no rows.
                return v == DBNull.Value ? null : v;
            }
        }
    }
}
