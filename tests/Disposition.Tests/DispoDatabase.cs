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
        public static string Data(string name) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name);

        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "dispo-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { Data("dispo-seed.sql"), Data("dispo-052-seed.sql") });
            return file;
        });

        public static string NewFile()
        {
            var file = Path.Combine(Path.GetTempPath(), "dispo-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        public static Mandant Open(string file = null) => HostSession.Open(file ?? NewFile(), 1, null, HostSession.DefaultUser);
    }
}
