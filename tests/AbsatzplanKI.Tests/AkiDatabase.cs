using System;
using System.IO;
using System.Linq;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AbsatzplanKI.Tests
{
    /// <summary>A company database with the schema and data/aki-wawi-seed.sql (copied for each test), a blob storage with
    /// the seed's forecast files, and the host's start of a macro.</summary>
    public static class AkiDatabase
    {
        private static string Data(string name) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name);

        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "aki-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { Data("aki-wawi-seed.sql") });
            return file;
        });

        /// <summary>Opens a fresh company; the blob storage is a new folder with the seed's files.</summary>
        public static Mandant Open(out string blobStorage)
        {
            var file = Path.Combine(Path.GetTempPath(), "aki-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            blobStorage = Path.Combine(Path.GetTempPath(), "akiblob-" + Guid.NewGuid().ToString("N"));
            var source = Data(Path.Combine("blobstorage", "Data"));
            foreach (var f in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
            {
                var target = Path.Combine(blobStorage, "Data", f.Substring(source.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(f, target);
            }
            Environment.SetEnvironmentVariable("RENLAREX_BLOBSTORAGE", blobStorage);
            return HostSession.Open(file, 1, null, HostSession.DefaultUser);
        }

        /// <summary>Runs a macro as the host does; its parameters come back with the values it set.</summary>
        public static NamedParameters Macro(Mandant man, Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase macro,
            out bool cancel, out string message, params string[] nameValues)
        {
            var parameters = new NamedParameters();
            foreach (var nv in nameValues)
            {
                var i = nv.IndexOf('=');
                parameters.Add(new NamedParameter(nv.Substring(0, i), nv.Substring(i + 1)));
            }
            return macro.Run(man, parameters, out cancel, out message);
        }
    }
}
