// Stand-in for the Renlarex host program: creates the company database (a SQLite file with the ERP schema and the
// project's sql/ scripts), runs seed scripts, loads plug-in assemblies and opens a company (Mandant).
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using SqlServerStandIn;

namespace RenlarexHost
{
    public static class HostSession
    {
        public const string DefaultUser = "sa";

        /// <summary>The repository root: BELNETOR_ROOT, else the first folder above the program holding stubs/RenlarexHost.</summary>
        public static string RepositoryRoot
        {
            get
            {
                var env = Environment.GetEnvironmentVariable("BELNETOR_ROOT");
                if (!string.IsNullOrEmpty(env)) return env;
                foreach (var start in new[] { AppDomain.CurrentDomain.BaseDirectory, Environment.CurrentDirectory })
                    for (var dir = new DirectoryInfo(start); dir != null; dir = dir.Parent)
                        if (File.Exists(Path.Combine(dir.FullName, "stubs", "RenlarexHost", "ErpSchema.sql"))) return dir.FullName;
                throw new DirectoryNotFoundException("Repository root not found (set BELNETOR_ROOT).");
            }
        }

        /// <summary>The ERP schema, then every NNN_*/sql/*.sql of the repository, in folder and file order.</summary>
        public static IEnumerable<string> SchemaScripts()
        {
            var root = RepositoryRoot;
            yield return Path.Combine(root, "stubs", "RenlarexHost", "ErpSchema.sql");
            foreach (var dir in Directory.GetDirectories(root).Where(d => Regex.IsMatch(Path.GetFileName(d), @"^\d{3}_")).OrderBy(d => d, StringComparer.Ordinal))
            {
                var sql = Path.Combine(dir, "sql");
                if (!Directory.Exists(sql)) continue;
                foreach (var f in Directory.GetFiles(sql, "*.sql").OrderBy(f => f, StringComparer.Ordinal)) yield return f;
            }
        }

        /// <summary>Runs a T-SQL script; batches are separated by lines holding only GO. Returns the failed batches' errors.</summary>
        public static List<string> RunScript(IDbConnection conn, string file, bool throwOnError = true)
        {
            var errors = new List<string>();
            foreach (var batch in Regex.Split(File.ReadAllText(file), @"^\s*GO\s*;?\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                if (batch.Trim().Length == 0 || Regex.Replace(batch, @"--[^\n]*", "").Trim().Length == 0) continue;
                using (var cmd = conn.CreateCommand())
                {
                    cmd.CommandText = batch;
                    try { cmd.ExecuteNonQuery(); }
                    catch (Exception ex) when (!throwOnError)
                    {
                        errors.Add(Path.GetFileName(file) + ": " + ex.Message);
                    }
                }
            }
            return errors;
        }

        /// <summary>A new database: the schema scripts, the company row and the user. Scripts that fail are reported, not fatal.</summary>
        public static List<string> CreateDatabase(string dbFile, short mandantId, string user)
        {
            var errors = new List<string>();
            using (var conn = new TSqlConnection("Data Source=" + dbFile))
            {
                conn.Open();
                foreach (var script in SchemaScripts())
                    errors.AddRange(RunScript(conn, script, false));
                Execute(conn, "INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (@m, 1, 0, '*', @name)", new { m = mandantId, name = "Mandant " + mandantId });
                Execute(conn, "INSERT INTO USysSecurityUser (UserName, Name) VALUES (@u, @u)", new { u = user });
            }
            return errors;
        }

        private static void Execute(IDbConnection conn, string sql, object values)
        {
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = sql;
                foreach (var p in values.GetType().GetProperties())
                {
                    var prm = cmd.CreateParameter();
                    prm.ParameterName = p.Name;
                    prm.Value = p.GetValue(values) ?? DBNull.Value;
                    cmd.Parameters.Add(prm);
                }
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>Runs seed scripts (T-SQL, GO-separated) on the database.</summary>
        public static void Seed(string dbFile, IEnumerable<string> seedFiles)
        {
            if (seedFiles == null) return;
            using (var conn = new TSqlConnection("Data Source=" + dbFile))
            {
                conn.Open();
                foreach (var f in seedFiles) RunScript(conn, f);
            }
        }

        /// <summary>Loads plug-in assemblies and registers their GARRITIX handlers with the host.</summary>
        public static List<Assembly> LoadPlugins(IEnumerable<string> files)
        {
            var list = new List<Assembly>();
            // the host's folder holds every installed module: an assembly asked for by name (072 for 163's factory,
            // belnetor.RENROZO for 029's check whether RENROZO is installed) is found beside any loaded plug-in
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) => list.Select(a => Path.Combine(Path.GetDirectoryName(a.Location), new AssemblyName(e.Name).Name + ".dll"))
                                                                     .Where(File.Exists).Select(Assembly.LoadFrom).FirstOrDefault();
            foreach (var f in files ?? Enumerable.Empty<string>())
            {
                // a library beside the plug-in in another version than the one asked for (a resource reader named by
                // its version, 033's form) is taken from the plug-in's folder, as the host's probing does
                var dir = Path.GetDirectoryName(Path.GetFullPath(f));
                AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
                {
                    var beside = Path.Combine(dir, new AssemblyName(e.Name).Name + ".dll");
                    return File.Exists(beside) ? Assembly.LoadFrom(beside) : null;
                };
                var asm = Assembly.LoadFrom(Path.GetFullPath(f));
                list.Add(asm);
                foreach (var t in Types(asm).Where(t => typeof(IGarritixCallback).IsAssignableFrom(t) && !t.IsAbstract && t.GetConstructor(Type.EmptyTypes) != null))
                    GarritixDefinitionManager.Register((IGarritixCallback)Activator.CreateInstance(t));
            }
            return list;
        }

        public static IEnumerable<Type> Types(Assembly asm)
        {
            try { return asm.GetTypes(); }
            catch (ReflectionTypeLoadException e) { return e.Types.Where(t => t != null); }
        }

        /// <summary>
        /// Opens company <paramref name="mandantId"/> on <paramref name="dbFile"/>, creating the database first when the
        /// file does not exist, and running the seed scripts. Load plug-ins before, so that their handlers see the
        /// company being opened (vl_AfterOpenMandant).
        /// </summary>
        public static Mandant Open(string dbFile, short mandantId = 1, IEnumerable<string> seedFiles = null, string user = DefaultUser)
        {
            dbFile = Path.GetFullPath(dbFile);
            if (!File.Exists(dbFile))
                foreach (var e in CreateDatabase(dbFile, mandantId, user)) Console.Error.WriteLine("schema: " + e);
            Seed(dbFile, seedFiles);
            return ApplicationEngine.CreateSession(dbFile, ApplicationToken.AddOn, null, new NamePasswordCredential(user, string.Empty)).CreateMandant(mandantId);
        }
    }
}
