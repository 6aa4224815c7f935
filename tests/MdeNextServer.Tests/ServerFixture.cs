using System.Data.SqlClient;
using System.Net.Http.Json;
using System.Text.RegularExpressions;
using belnetor.Data;
using Microsoft.AspNetCore.Mvc.Testing;

namespace MdeNextServer.Tests;

/// <summary>
/// The server as Program joins it, on a fresh SQLite file (through the SQL Server stand-in) that holds the
/// schema as the host stand-in creates it (its ERP DDL, then every NNN_*/sql script in folder order) and seed.sql;
/// the global connection and connection "belnetor_1" both point at it.
/// </summary>
public sealed class ServerFixture : IDisposable
{
    public const string Conn = "belnetor_1";

    public string DataDir { get; } = Directory.CreateTempSubdirectory("mdenext").FullName;
    public WebApplicationFactory<belnetor.MdeNext.Server.Program> Factory { get; }
    public HttpClient Client { get; }
    public DataConnection Connection => new() { Server = DataDir, Database = "belnetor", ManId = 1, User = "sa" };

    public ServerFixture()
    {
        Environment.SetEnvironmentVariable(SqlConnection.DataFolderVariable, DataDir);
        File.Delete(Path.Combine(AppContext.BaseDirectory, "belnetor.Data"));
        var root = RepoRoot();
        var scripts = Directory.GetDirectories(root, "???_*").Select(d => Path.Combine(d, "sql")).Where(Directory.Exists)
            .OrderBy(d => d, StringComparer.Ordinal)
            .SelectMany(d => Directory.GetFiles(d, "*.sql").OrderBy(f => f, StringComparer.Ordinal))
            .Prepend(Path.Combine(root, "stubs/RenlarexHost/ErpSchema.sql"));
        using (var conn = Connection.GetDbConnection())
        {
            conn.Open();
            foreach (var file in scripts)
                RunScript(conn, File.ReadAllText(file), skipFailures: true);
            RunScript(conn, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "seed.sql")));
        }
        Factory = new WebApplicationFactory<belnetor.MdeNext.Server.Program>();
        Client = Factory.CreateClient();
        Client.PostAsJsonAsync("api/connections/AttachGlobal", Connection).Result.EnsureSuccessStatusCode();
        Client.PostAsJsonAsync("api/connections/Add", Connection).Result.EnsureSuccessStatusCode();
    }

    /// <summary>
    /// Runs a T-SQL script, batch by batch (batches separated by GO lines). Schema scripts skip a failing batch as the
    /// host stand-in does (a table two folders both create, a statement the stand-in cannot run).
    /// </summary>
    public static void RunScript(System.Data.IDbConnection conn, string script, bool skipFailures = false)
    {
        foreach (var batch in Regex.Split(script, @"^\s*GO\s*;?\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            if (string.IsNullOrWhiteSpace(Regex.Replace(batch, @"--[^\n]*", "")))
                continue;
            using var cmd = conn.CreateCommand();
            cmd.CommandText = batch;
            try
            {
                cmd.ExecuteNonQuery();
            }
            catch (Exception) when (skipFailures)
            {
            }
        }
    }

    public static string RepoRoot()
    {
        var dir = new DirectoryInfo(AppContext.BaseDirectory);
        while (dir != null && !Directory.Exists(Path.Combine(dir.FullName, "153_belnetorMdeNextServer")))
            dir = dir.Parent;
        return dir?.FullName ?? throw new DirectoryNotFoundException("repository root");
    }

    public void Dispose()
    {
        Client.Dispose();
        Factory.Dispose();
        File.Delete(Path.Combine(AppContext.BaseDirectory, "belnetor.Data"));
    }
}

[CollectionDefinition("server")]
public class ServerCollection : ICollectionFixture<ServerFixture> { }
