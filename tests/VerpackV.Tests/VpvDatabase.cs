/*
 * Builds one seeded company database per test run and gives each test its own copy of it, so the
 * writes of one test never reach another.
 */
using System;
using System.IO;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace VerpackV.Tests
{
    /// <summary>A company database with the schema and the seeds of data/ (master data, the sales document 9001, one
    /// open recalculation row), copied for each test.</summary>
    public static class VpvDatabase
    {
        /// <summary>
        /// Seed scripts are read from the data folder beside the test assembly and passed to Seed
        /// in this order.
        /// </summary>
        public static readonly string[] Seeds = { "vpv-stammdaten.sql", "vpv-beleg.sql", "vpv-recalc.sql" };

        /// <summary>
        /// Built on first use and reused afterwards: the schema and the seeds are applied once,
        /// into a temp file with a unique name.
        /// </summary>
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "vpv-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, Array.ConvertAll(Seeds, s => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s)));
            return file;
        });

        public static string NewFile()
        {
            var file = Path.Combine(Path.GetTempPath(), "vpv-" + Guid.NewGuid().ToString("N") + ".db");
            // Each copy has its own unique name, so tests never write to the template itself.
            File.Copy(Template.Value, file);
            return file;
        }

        /// <summary>
        /// A null file opens a fresh copy; the database opens as company 1 with the default user.
        /// </summary>
        public static Mandant Open(string file = null) => HostSession.Open(file ?? NewFile(), 1, null, HostSession.DefaultUser);
    }
}
