/*
 * Builds Waage objects from rows of the abaWaage table for one Mandant. GetWaagen lists the ids
 * and calls GetWaage for each; GetWaage reads the row, creates the provider named in ProviderName
 * through ObjectFactory and attaches a database logger on the same connection. Every query method
 * opens the connection only if it was not open and closes it only in that case, so a caller's open
 * connection stays open. GetAvailableWaage and GetTcpIpConnection serve selection lists and direct
 * TCP access without building a provider.
 */
using System;
using System.Collections.Generic;
using System.Data;
using belnetor.Data;

namespace belnetor.Waage.Core;

public class WaageProviderFactory
{
    /// <summary>
    /// Returns every scale of the Mandant, active or not; the ids are collected and the reader
    /// closed before GetWaage runs, since GetWaage queries the same connection and a connection
    /// commonly allows only one open reader.
    /// </summary>
    public static List<Waage> GetWaagen(string benutzer, IDbConnection conn, short manId)
    {
        List<Waage> waagen = new List<Waage>();
        IDbCommand cmd = conn.CreateCommand();
        cmd.CommandText = $"select WaageId from abaWaage where Mandant = {manId}";
        cmd.CommandType = CommandType.Text;

        if (conn == null)
            return null;

        bool connClosed = false;
        if (conn.State != ConnectionState.Open)
        {
            // Remembers that this call opened the connection, so the finally block closes it only
            // then.
            conn.Open();
            connClosed = true;
        }

        try
        {
            List<int> waageIds = new List<int>();
            using (IDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    if (!reader.IsDBNull(reader.GetOrdinal("WaageId")))
                        waageIds.Add(reader.GetInt32(reader.GetOrdinal("WaageId")));
                }
            }

            // A row without ConnectionString makes GetWaage throw, which aborts the whole list
            // after the finally block runs.
            foreach (int waageId in waageIds)
            {
                Waage waage = GetWaage(
                    benutzer, conn, manId, 
                    waageId);
                if (waage != null)
                    waagen.Add(waage);
            }
        }
        finally
        {
            if (connClosed)
                conn.Close();
        }
        return waagen;
    }

    /// <summary>
    /// Reads one row, with missing columns keeping their defaults: empty strings, zero MaxGewicht
    /// and false flags. A missing row leaves connectionString empty and ends in the
    /// ErrWaageNotFound exception.
    /// </summary>
    public static Waage GetWaage(string benutzer, IDbConnection conn, short manId, int waageId)
    {
        string providerName = "";
        string connectionString = "";
        string waage;
        decimal maxGew;
        maxGew = decimal.Zero;
        bool memo = false;
        bool etikett = false;

        String queryString =
            $"SELECT * FROM abaWaage WHERE Mandant = {manId} AND WaageId = {waageId}";
        string masseneinheit = "";
        short decimalstellen = 0;
        string transferPath = "";

        IDbCommand cmd = conn.CreateCommand();
        cmd.CommandText = queryString;
        cmd.CommandType = CommandType.Text;

        if (conn == null)
            return null;

        bool connClosed = false;
        if (conn.State != ConnectionState.Open)
        {
            conn.Open();
            connClosed = true;
        }

        try
        {
            using (IDataReader reader = cmd.ExecuteReader())
            {
                if (reader.Read())
                {
                    if (!reader.IsDBNull(reader.GetOrdinal("ProviderName")))
                        providerName = reader.GetString(reader.GetOrdinal("ProviderName"));
                    if (!reader.IsDBNull(reader.GetOrdinal("ConnectionString")))
                        connectionString = reader.GetString(reader.GetOrdinal("ConnectionString"));
                    if (!reader.IsDBNull(reader.GetOrdinal("Waage")))
                        waage = reader.GetString(reader.GetOrdinal("Waage"));
                    if (!reader.IsDBNull(reader.GetOrdinal("MaxGewicht")))
                        maxGew = reader.GetDecimal(reader.GetOrdinal("MaxGewicht"));
                    // The flag columns are smallints where only -1 means true; 0, 1 or any other
                    // value reads as false.
                    if (!reader.IsDBNull(reader.GetOrdinal("MitMemo")))
                        memo = (reader.GetInt16(reader.GetOrdinal("MitMemo")) == -1);
                    if (!reader.IsDBNull(reader.GetOrdinal("MitEtikett")))
                        etikett = (reader.GetInt16(reader.GetOrdinal("MitEtikett")) == -1);
                    if (!reader.IsDBNull(reader.GetOrdinal("Masseeinheit")))
                        masseneinheit = reader.GetString(reader.GetOrdinal("Masseeinheit"));
                    if (!reader.IsDBNull(reader.GetOrdinal("Decimalstellen")))
                        decimalstellen = reader.GetInt16(reader.GetOrdinal("Decimalstellen"));
                    if (!reader.IsDBNull(reader.GetOrdinal("TransferPath")))
                        transferPath = reader.GetString(reader.GetOrdinal("TransferPath"));
                }
            }
        }
        finally
        {
            if (connClosed)
                conn.Close();
        }

        // Checked after the connection is restored, so the throw leaves it in the state the caller
        // passed in.
        if (string.IsNullOrEmpty(connectionString))
            throw new Exception(String.Format(Resource1.ErrWaageNotFound, waageId));

        ICommunicationProvider commProvider = CreateCommunicationProvider(providerName, connectionString);

        Waage newwaage = new Waage(benutzer, waageId, maxGew, masseneinheit, decimalstellen,
            commProvider, new DBProtokollLogger(conn))
        {
            FtpConnection = FtpConnection.FromConnectionString(connectionString),
            TCPIPConnection = TCPIPConnection.FromConnectionString(connectionString),
            TransferPath = transferPath,
            Memo = memo,
            Etikett = etikett
        };
        return newwaage;
    }

    /// <summary>
    /// Instantiates the provider by name and calls Create with the connection string before
    /// returning it; an object that is not an ICommunicationProvider raises ArgumentException.
    /// </summary>
    public static ICommunicationProvider? CreateCommunicationProvider(string providerName, string connectionString)
    {
        object prov = ObjectFactory.Create(providerName);
        if (prov is ICommunicationProvider provider)
        {
            provider.Create(connectionString);
            return provider;
        }

        throw new ArgumentException("Unsupported CommunicationProvider");
    }

    /// <summary>
    /// Lists only rows with Aktiv = -1, keyed by WaageId with the Waage name; Dictionary.Add throws
    /// ArgumentException on a repeated id.
    /// </summary>
    public static Dictionary<int, string> GetAvailableWaage(int manId, IDbConnection conn)
    {
        Dictionary<int, string> waagen = new Dictionary<int, string>();
        string queryString =
            $"SELECT WaageId, Waage FROM abaWaage WHERE Mandant = {manId} AND Aktiv = -1";
        IDbCommand cmd = conn.CreateCommand();
        cmd.CommandText = queryString;
        cmd.CommandType = CommandType.Text;

        if (conn == null)
            return null;

        bool connClosed = false;
        if (conn.State != ConnectionState.Open)
        {
            conn.Open();
            connClosed = true;
        }

        try
        {
            using (IDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    {
                        waagen.Add(reader.GetInt32(reader.GetOrdinal("WaageId")), reader.GetString(reader.GetOrdinal("Waage")));
                    }
                }
            }
        }
        finally
        {
            if (connClosed)
                conn.Close();
        }
        return waagen;
    }

    /// <summary>
    /// Reads only ConnectionString and parses it into TCP/IP settings, throwing ErrWaageNotFound
    /// when the row or value is missing, as GetWaage does.
    /// </summary>
    public static TCPIPConnection GetTcpIpConnection(IDbConnection conn, short manId, int waageId)
    {
        string queryString =
            $"SELECT ConnectionString FROM abaWaage WHERE Mandant = {manId} AND WaageId = {waageId}";
        string connectionString = "";
        IDbCommand cmd = conn.CreateCommand();
        cmd.CommandText = queryString;
        cmd.CommandType = CommandType.Text;

        if (conn == null)
            return null;

        bool connClosed = false;
        if (conn.State != ConnectionState.Open)
        {
            conn.Open();
            connClosed = true;
        }

        try
        {
            using (IDataReader reader = cmd.ExecuteReader())
            {
                if (reader.Read())
                {
                    if (!reader.IsDBNull(reader.GetOrdinal("ConnectionString")))
                        connectionString = reader.GetString(reader.GetOrdinal("ConnectionString"));
                }
            }
        }
        finally
        {
            if (connClosed)
                conn.Close();
        }

        if (string.IsNullOrEmpty(connectionString))
            throw new Exception(String.Format(Resource1.ErrWaageNotFound, waageId));

        return TCPIPConnection.FromConnectionString(connectionString);
    }
}
