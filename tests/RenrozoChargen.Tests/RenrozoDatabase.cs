/*
 * Builds one seeded template database per run, copies it to a fresh temp file for each test, and
 * opens company 1 on that copy while a handler is registered, clearing the registration right
 * after. Scalar queries through the open company's own connection and transaction, so it sees that
 * session's writes. Disabling parallel tests keeps the global register/clear pair from
 * overlapping.
 */
using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using RenlarexHost;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RenrozoChargen.Tests
{
    /// <summary>Company 1 with the schema and the RENROZO seeds (data\rnz-seed.sql, then this
    /// project's own seeds), made once and copied for each test; opened with 029's company handler (Dapper writes true
    /// as -1).</summary>
    public static class RenrozoDatabase
    {
        private static readonly string[] Seeds = { "rnz-seed.sql", "rnzc-seed.sql", "rnzc-analysen-seed.sql" };

        /// <summary>
        /// Lazy builds the template at most once, on first use; later files are plain copies
        /// without schema creation or seeding.
        /// </summary>
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "rnzc-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            // Seeds load in array order, and any seed file missing from the data folder is
            // skipped.
            HostSession.Seed(file, Seeds.Select(s => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s)).Where(File.Exists));
            return file;
        });

        public static string NewFile()
        {
            var file = Path.Combine(Path.GetTempPath(), "rnzc-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        public static Mandant Open(string file = null)
        {
            GarritixDefinitionManager.Register(new belnetor.Sage100.Integration.GARRITIX.GarritixHandler());
            // A null file opens a fresh copy; finally clears the handler whether opening succeeds
            // or throws.
            try { return HostSession.Open(file ?? NewFile(), 1, null, HostSession.DefaultUser); }
            finally { GarritixDefinitionManager.Clear(); }
        }

        public static T Scalar<T>(this Mandant man, string sql, object args = null) =>
            man.MainDevice.RealConnection().QueryFirstOrDefault<T>(sql, args, man.MainDevice.RealTransaction());
    }
}
