/*
 * Gives each test its own copy of a seeded database and runs the host program against it. NewFile
 * builds and seeds one template per seed name on first use, then copies it to a new temp file.
 * Open prepares Dapper and opens a file with the default user. Run passes the file, each plugin
 * path and the command to the host's Main.
 */
using System;
using System.IO;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WawiBelege.Tests
{
    /// <summary>A company database with the schema, one seed of this area, copied for each test.</summary>
    public static class WawiBelegeDatabase
    {
        /// <summary>
        /// Shared cache from seed name to template path, so a seed is built once per process and
        /// later calls only copy it.
        /// </summary>
        private static readonly System.Collections.Generic.Dictionary<string, string> Templates = new System.Collections.Generic.Dictionary<string, string>();

        public static string Data(string name) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name);

        public static string NewFile(string seed)
        {
            if (!Templates.TryGetValue(seed, out var template))
            {
                template = Path.Combine(Path.GetTempPath(), "wawi3-template-" + Guid.NewGuid().ToString("N") + ".db");
                HostSession.CreateDatabase(template, 1, HostSession.DefaultUser);
                HostSession.Seed(template, new[] { Data(seed) });
                Templates[seed] = template;
            }
            var file = Path.Combine(Path.GetTempPath(), "wawi3-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(template, file);
            return file;
        }

        public static Mandant Open(string file)
        {
            belnetor.Shared.Data.Bootstrap.BoostrapDapper();
            return HostSession.Open(file, 1, null, HostSession.DefaultUser);
        }

        /// <summary>The host runner's own start on the file with the plug-in DLLs of the test's output folder.</summary>
        public static int Run(string file, string[] plugins, params string[] command)
        {
            var args = new System.Collections.Generic.List<string> { "--db", file };
            // Example: plugins {"a.dll"} gives "--db", file, "--plugin", "<output folder>/a.dll",
            // then the command words.
            foreach (var p in plugins) { args.Add("--plugin"); args.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p)); }
            args.AddRange(command);
            // The finally clears the definition manager even when Main throws.
            try { return RenlarexHost.Program.Main(args.ToArray()); }
            finally { Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear(); }
        }
    }
}
