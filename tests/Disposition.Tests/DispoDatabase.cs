/*
 * Gives each test its own company database file in the temp directory by copying a template that
 * is built at most once per process. The base template is created and seeded on first use; the 053
 * template copies it and seeds one more script on top, so asking for a 053 file builds both. Open
 * makes a fresh copy when no file is passed and opens company 1 as the default user.
 */
using System;
using System.IO;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Disposition.Tests
{
    /// <summary>A company database with the schema, data/dispo-seed.sql and data/dispo-052-seed.sql, copied for each test.</summary>
    public static class DispoDatabase
    {
        /// <summary>
        /// Seed scripts are resolved against the test binaries' directory, so the data folder has
        /// to be present in the output.
        /// </summary>
        public static string Data(string name) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name);

        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            // A new GUID in each name keeps files of parallel processes or earlier runs from
            // colliding.
            var file = Path.Combine(Path.GetTempPath(), "dispo-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { Data("dispo-seed.sql"), Data("dispo-052-seed.sql") });
            return file;
        });

        /// <summary>The template with data/dispo-053-seed.sql on top (053's macros and screens).</summary>
        private static readonly Lazy<string> Template053 = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "dispo053-template-" + Guid.NewGuid().ToString("N") + ".db");
            // Reading Template.Value here builds the base template first if no test has needed it
            // yet.
            File.Copy(Template.Value, file);
            HostSession.Seed(file, new[] { Data("dispo-053-seed.sql") });
            return file;
        });

        public static string NewFile() => Copy(Template.Value);

        public static string NewFile053() => Copy(Template053.Value);

        private static string Copy(string template)
        {
            var file = Path.Combine(Path.GetTempPath(), "dispo-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(template, file);
            return file;
        }

        public static Mandant Open(string file = null) => HostSession.Open(file ?? NewFile(), 1, null, HostSession.DefaultUser);

        public static Mandant Open053() => Open(NewFile053());
    }
}
