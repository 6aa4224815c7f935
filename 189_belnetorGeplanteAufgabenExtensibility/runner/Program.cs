using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Shared.Data;
using RenlarexHost;

namespace belnetor.GeplanteAufgaben.Runner
{
    /// <summary>
    /// Starts scheduled tasks the way the task scheduler does:
    ///   list                             the task keys found in the assemblies beside the runner
    ///   run KEY ["Name:=Wert;..."]       runs the task KEY with that parameter string on a Mandant
    ///                                    opened by the ERP host stand-in with the base add-on's (029's)
    ///                                    handler loaded (options as the host's:
    ///                                    --db file, --mandant n, --user name, --seed file.sql ...),
    ///                                    printing each progress report and the outcome
    ///   --global file.db                 first makes that database the global (configuration)
    ///                                    connection, saved in the file belnetor.Data beside the runner
    /// </summary>
    internal static class Program
    {
        private const string Usage = "usage: belnetor.GeplanteAufgaben.Runner [--db file] [--mandant n] [--user name] [--seed file.sql]... [--global file.db]\n"
                                     + "       list | run KEY [\"Name:=Wert;...\"]";

        private static int Main(string[] args)
        {
            string db = "renlarex.db", user = HostSession.DefaultUser, global = null;
            short mandant = 1;
            var seeds = new List<string>();
            var rest = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--db": db = args[++i]; break;
                    case "--mandant": mandant = short.Parse(args[++i], CultureInfo.InvariantCulture); break;
                    case "--user": user = args[++i]; break;
                    case "--seed": seeds.Add(args[++i]); break;
                    case "--global": global = args[++i]; break;
                    default: rest.Add(args[i]); break;
                }
            }

            var catalog = TaskHandlerCatalog.FromFolder(AppDomain.CurrentDomain.BaseDirectory);
            if (rest.Count == 1 && rest[0] == "list")
            {
                foreach (var task in catalog.Keys)
                    Console.WriteLine($"{task.Key}\t{task.Text}\t{catalog[task.Key].FullName}");
                return 0;
            }
            if (rest.Count < 2 || rest.Count > 3 || rest[0] != "run")
            {
                Console.Error.WriteLine(Usage);
                return 2;
            }

            string key = rest[1];
            string parameter = rest.Count > 2 ? rest[2] : "";
            // the ERP opens every company with its base add-on (029) loaded: its handler sets up Dapper on the open
            HostSession.LoadPlugins(new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.Sage100.Integration.dll") });
            using (var man = HostSession.Open(db, mandant, seeds, user))
            {
                if (global != null)
                    ConnectionsManager.Instance.AttachGlobalConnection(new DataConnection { Database = Path.GetFullPath(global) });
                Console.WriteLine($"{key} auf Mandant {man.Id} ({man.MainDevice.DatabaseFile}), Parameter: {parameter}");
                try
                {
                    catalog.Run(key, parameter, man, man.Id, man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, new ConsoleProgress());
                    Console.WriteLine($"{key}: beendet");
                    return 0;
                }
                catch (Exception ex)
                {
                    Console.WriteLine($"{key}: Fehler: {ex}");
                    return 1;
                }
            }
        }

        /// <summary>Prints each report when it is made (Progress&lt;T&gt; would post it to the thread pool).</summary>
        private class ConsoleProgress : IProgress<TaskExecutionProgressReport>
        {
            public void Report(TaskExecutionProgressReport value) => Console.WriteLine("  " + value);
        }
    }
}
