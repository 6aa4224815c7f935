using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RenrozoPaletten.Tests
{
    /// <summary>A company database with the schema and the RENROZO pallet seeds (data/), copied for each test.</summary>
    public static class PalDatabase
    {
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "pal-template-" + Guid.NewGuid().ToString("N") + ".db");
            Failed = HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            var dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            HostSession.Seed(file, new[] { "rnz-seed.sql", "pal-seed.sql", "rtd-seed.sql" }.Select(f => Path.Combine(dir, f)));
            return file;
        });

        /// <summary>Batches of the schema that failed (reported by CreateDatabase).</summary>
        public static List<string> Failed { get; private set; }

        public static string NewFile()
        {
            var file = Path.Combine(Path.GetTempPath(), "pal-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        public static Mandant Open(string file = null) => HostSession.Open(file ?? NewFile(), 1, null, HostSession.DefaultUser);

        /// <summary>The host runner's own start on the file with plug-in DLLs of the test's output folder.</summary>
        public static int Run(string file, string[] plugins, params string[] command)
        {
            var args = new List<string> { "--db", file };
            foreach (var p in plugins) { args.Add("--plugin"); args.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p)); }
            args.AddRange(command);
            try { return RenlarexHost.Program.Main(args.ToArray()); }
            finally { Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear(); }
        }
    }
}
