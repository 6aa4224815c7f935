/*
 * Builds each seeded company database once per test run and hands every test a fresh copy of it,
 * so no two tests write to the same file. Both templates are lazy. The plain one is created and
 * seeded on first use. The RTD one copies the plain one and adds its extra seed. Tests run one at
 * a time across the whole assembly.
 */
using System;
using System.IO;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Konditionen.Tests
{
    /// <summary>A company database with the schema and data/konditionen-seed.sql, copied for each test.</summary>
    public static class KonditionenDatabase
    {
        /// <summary>
        /// In its default mode, Lazy runs this factory only once, even when it is first used from
        /// several threads.
        /// </summary>
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "kond-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "konditionen-seed.sql") });
            return file;
        });

        // the seed of the conditions' GARRITIX and RealTimeData jobs on top (konditionen-rtd-seed.sql)
        private static readonly Lazy<string> RtdTemplate = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "kond-rtd-template-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "konditionen-rtd-seed.sql") });
            return file;
        });

        public static string NewRtdFile()
        {
            var file = Path.Combine(Path.GetTempPath(), "kond-rtd-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(RtdTemplate.Value, file);
            return file;
        }

        public static string NewFile()
        {
            var file = Path.Combine(Path.GetTempPath(), "kond-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        /// <summary>
        /// Without a file it opens a new copy. Passing a file reopens a copy that a host run has
        /// changed.
        /// </summary>
        public static Mandant Open(string file = null) => HostSession.Open(file ?? NewFile(), 1, null, HostSession.DefaultUser);
    }
}
