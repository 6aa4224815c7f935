/*
 * Parses a scale's connection string into network settings and into FTP settings, both through
 * DbConnectionStringBuilder, so one string can carry the keys of both. Keys that are absent become
 * null strings or zero numbers.
 */
using System;
using System.Data.Common;

namespace belnetor.Waage.Core;

/// <summary>
/// Network settings of a scale from its abaWaage connection string, e.g.
/// "IPAddress=127.0.0.1;Port=4001;Timeout=5000;WaageNummer=1".
/// </summary>
public class TCPIPConnection
{
    public string IPAddress { get; set; }
    public int Port { get; set; }
    public int Timeout { get; set; }
    public int WaageNummer { get; set; }

    public static TCPIPConnection FromConnectionString(string connectionString)
    {
        // The builder splits the string on ';' and '=', matches keys without regard to case, and
        // throws ArgumentException on malformed input.
        var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
        return new TCPIPConnection
        {
            IPAddress = GetValue(builder, "IPAddress"),
            Port = Convert.ToInt32(GetValue(builder, "Port") ?? "0"),
            Timeout = Convert.ToInt32(GetValue(builder, "Timeout") ?? "0"),
            WaageNummer = Convert.ToInt32(GetValue(builder, "WaageNummer") ?? "0")
        };
    }

    /// <summary>
    /// Returns null for an absent key instead of throwing, so callers can apply their own default
    /// with ??.
    /// </summary>
    internal static string GetValue(DbConnectionStringBuilder builder, string key)
    {
        return builder.TryGetValue(key, out var value) ? Convert.ToString(value) : null;
    }
}

/// <summary>
/// FTP settings of a scale from the same connection string: "FtpPath=…;FtpUser=…;FtpPass=…".
/// </summary>
public class FtpConnection
{
    public string FtpPath { get; set; }
    public string FtpUser { get; set; }
    public string FtpPass { get; set; }

    /// <summary>
    /// No key is required here, and absent FTP keys simply stay null.
    /// </summary>
    public static FtpConnection FromConnectionString(string connectionString)
    {
        var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
        return new FtpConnection
        {
            FtpPath = TCPIPConnection.GetValue(builder, "FtpPath"),
            FtpUser = TCPIPConnection.GetValue(builder, "FtpUser"),
            FtpPass = TCPIPConnection.GetValue(builder, "FtpPass")
        };
    }
}
