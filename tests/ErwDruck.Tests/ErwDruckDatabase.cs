/*
 * Builds one seeded company database per test process and gives each test its own copy of it, so a
 * test can change data without affecting the others. The template is created and seeded lazily on
 * the first NewFile call, and Open opens a copy as company 1 under the default user.
 */
using System;
using System.IO;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ErwDruck.Tests
{
    /// <summary>A company database with the schema, data/telrirel-seed.sql and data/erwdruck-seed.sql, copied for each test.</summary>
    public static class ErwDruckDatabase
    {
        /// <summary>
        /// This runs only on first access, and every later NewFile copies the finished file, so
        /// schema creation and seeding happen once per test process.
        /// </summary>
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "edr-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { Data("telrirel-seed.sql"), Data("erwdruck-seed.sql") });
            return file;
        });

        public static string Data(string name) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name);

        public static string NewFile()
        {
            var file = Path.Combine(Path.GetTempPath(), "edr-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        public static Mandant Open(string file = null)
        {
            belnetor.Shared.Data.Bootstrap.BoostrapDapper(); // the ERP's booleans (-1/0), as 029's handler registers them on company open
            return HostSession.Open(file ?? NewFile(), 1, null, HostSession.DefaultUser);
        }
    }
}
