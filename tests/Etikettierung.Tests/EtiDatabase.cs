using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Etikettierung.Tests
{
    /// <summary>Company databases with the schema and seeds of data/, one template per seed list, copied for each test;
    /// prints and RFID tags go to a fresh folder per test.</summary>
    public static class EtiDatabase
    {
        private static readonly Dictionary<string, string> Templates = new Dictionary<string, string>();

        public static string NewFile(params string[] seeds)
        {
            var key = string.Join("|", seeds);
            if (!Templates.TryGetValue(key, out var template))
            {
                template = Path.Combine(Path.GetTempPath(), "eti-template-" + Guid.NewGuid().ToString("N") + ".db");
                HostSession.CreateDatabase(template, 1, HostSession.DefaultUser);
                HostSession.Seed(template, seeds.Select(s => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s)).ToArray());
                Templates[key] = template;
            }
            var file = Path.Combine(Path.GetTempPath(), "eti-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(template, file);
            return file;
        }

        public static Mandant Open(params string[] seeds) => HostSession.Open(NewFile(seeds), 1, null, HostSession.DefaultUser);

        /// <summary>A new empty folder that the report engine stand-in prints into (and the RFID field lies in).</summary>
        public static string NewOutputFolder()
        {
            var dir = Path.Combine(Path.GetTempPath(), "eti-out-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", Path.Combine(dir, "print"));
            Environment.SetEnvironmentVariable("BELNETOR_RFID_DIR", dir);
            return dir;
        }

        public static object Scalar(Mandant man, string sql) => man.MainDevice.GenericConnection.ExecuteScalar(sql);

        public static int Count(Mandant man, string sql) => Convert.ToInt32(Scalar(man, sql));
    }
}
