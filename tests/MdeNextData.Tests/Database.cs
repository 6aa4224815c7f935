/*
 * Builds a database for one test class or test case and deletes its folder on disposal. The
 * constructor finds the repository root by walking up from the test output folder. It then runs
 * the ERP schema script and every sql/ folder in the order of Scripts. Tests open connections
 * through Open and can run further scripts through Run.
 */
using System.Data;
using System.Text.RegularExpressions;
using belnetor.Data;

namespace MdeNextData.Tests;

/// <summary>
/// A fresh database file of the SQL Server stand-in with the ERP schema and the server-side sql/ scripts.
/// </summary>
public sealed class Database : IDisposable
{
    /// <summary>
    /// The order matters: the schema comes first and each later folder builds on the ones before. A
    /// folder's .sql files run sorted by file name.
    /// </summary>
    private static readonly string[] Scripts =
        { "stubs/RenlarexHost/ErpSchema.sql", "168_belnetorData/sql", "117_belnetorDataSync/sql", "160_belnetorMdeNextData/sql" };

    public string Folder { get; } = Directory.CreateTempSubdirectory("mdenextdata").FullName;
    /// <summary>
    /// Returns a new DataConnection on each access, pointing at this instance's folder for client
    /// 1.
    /// </summary>
    public DataConnection Connection => new() { Server = Folder, Database = "belnetor", ManId = 1 };

    public Database()
    {
        Bootstrap.BoostrapDapper();
        // Clears user-defined field definitions cached from earlier databases before the scripts
        // create the new ones.
        UserDefinedFieldsProvider.ResetCache();
        var root = new DirectoryInfo(AppContext.BaseDirectory);
        // Walks up the directory tree until a folder holding 160_belnetorMdeNextData is found,
        // taking that as the repository root.
        while (!Directory.Exists(Path.Combine(root.FullName, "160_belnetorMdeNextData")))
            root = root.Parent!;
        using var conn = Open();
        foreach (var path in Scripts.Select(s => Path.Combine(root.FullName, s)))
        {
            // A path that is not a folder is taken as a single script file, and skipped if the
            // file does not exist.
            var files = Directory.Exists(path) ? Directory.GetFiles(path, "*.sql").Order() : new[] { path }.Where(File.Exists);
            foreach (var file in files)
                Run(conn, File.ReadAllText(file));
        }
    }

    public IDbConnection Open()
    {
        var conn = ConnectionFactory.GetDbConnection(Connection, DatabaseEngine.SqlServer);
        conn.Open();
        return conn;
    }

    /// <summary>Runs a T-SQL script batch by batch (GO lines).</summary>
    public static void Run(IDbConnection conn, string script)
    {
        // Splits on lines that hold only GO, in any case, as SQL Server tools do.
        foreach (var batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            // A batch that holds nothing but -- comments is skipped; the comment stripping is used
            // only for this check, not for the text that runs.
            if (string.IsNullOrWhiteSpace(Regex.Replace(batch, "--[^\n]*", "")))
                continue;
            using var cmd = conn.CreateCommand();
            cmd.CommandText = batch;
            cmd.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Removes the whole folder, database file included.
    /// </summary>
    public void Dispose() => Directory.Delete(Folder, true);
}
