/*
 * Holds the named DataConnections stored in a global SQL Server database, keyed by lower-cased
 * name. CreateInstance loads the saved global connection, if there is one. Attaching a global
 * connection clears the dictionary and refills it from that database. AttachConnection and
 * DetachConnection change the dictionary and write each change back through the global connection.
 * They do nothing until a global connection is attached. Lookups ignore case because every key and
 * every search name is lower-cased.
 */
using belnetor.Data;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;

namespace belnetor.Data;

public class ConnectionsManager
{
    private readonly ILogger<ConnectionsManager> _logger;
    public DataConnection GlobalConnection { get; private set; } = null;
    public ConcurrentDictionary<string, DataConnection> DataConnections { get; private set; } = new();

    private ConnectionsManager(ILogger<ConnectionsManager> logger)
    {
        _logger = logger;
    }

    public static ConnectionsManager CreateInstance(ILogger<ConnectionsManager> logger)
    {
        ConnectionsManager cm = new(logger);
        DataConnection dataConnection = DataConnectionProvider.GetGlobalConnection();
        if (dataConnection != null)
        {
            // save is false because this connection was just read from the saved store.
            cm.AttachGlobalConnection(dataConnection, false);
        }
        return cm;
    }

    private void InitConnections(IEnumerable<DataConnection> connections)
    {
        foreach (DataConnection dataConnection in connections)
        {
            // TryAdd keeps the first connection for a name, so a later one differing only in case
            // is dropped without a log entry.
            if (DataConnections.TryAdd(dataConnection.Name.ToLower(), dataConnection))
            {
                _logger.LogInformation("Connection '{name}' initialized.", dataConnection.Name);
            }
        }
    }

    private void AttachGlobalConnection(DataConnection conn, bool save)
    {
        try
        {
            // The dictionary is cleared before the attach is tried, so a failure leaves it empty
            // with GlobalConnection null. A null conn only clears it and keeps the previous
            // GlobalConnection.
            DataConnections.Clear();
            _logger.LogInformation("DataConnections cleared");
            if (conn != null)
            {
                var dataConnections = DataConnectionProvider.Get(ConnectionFactory.GetDbConnection(conn, DatabaseEngine.SqlServer), null);
                if (save)
                {
                    // The connection is saved only after its list of connections was read without
                    // error.
                    DataConnectionProvider.SaveGlobalConnection(conn);
                }
                GlobalConnection = conn;
                InitConnections(dataConnections);
                _logger.LogInformation("Global connection '{Name}' attached.", conn.Name);
            }
        }
        catch (Exception e)
        {
            _logger.LogError(e, "Error attaching global connection");
            GlobalConnection = null;
            throw;
        }
    }
    public void AttachGlobalConnection(DataConnection conn)
    {
        AttachGlobalConnection(conn, true);
    }



    public void AttachConnection(DataConnection conn)
    {
        if (GlobalConnection == null)
        {
            return;
        }
        // AddOrUpdate returns the value now stored, which is conn, so the log and the upsert run
        // on every call made while a global connection is attached.
        if (DataConnections.AddOrUpdate(conn.Name.ToLower(), conn, (key, oldValue) => conn) != null)
        {
            _logger.LogInformation("Connection '{Name}' attached.", conn.Name);
            DataConnectionProvider.Upsert(ConnectionFactory.GetDbConnection(GlobalConnection, DatabaseEngine.SqlServer), conn);
        }
    }


    public void DetachConnection(DataConnection conn)
    {
        if (GlobalConnection == null)
        {
            return;
        }
        if (DataConnections.TryRemove(conn.Name.ToLower(), out DataConnection existing))
        {
            _logger.LogInformation("Connection '{Name}' dettached.", conn.Name);
            DataConnectionProvider.Delete(ConnectionFactory.GetDbConnection(GlobalConnection, DatabaseEngine.SqlServer), conn);
        }
    }


    public void DetachConnection(string connName)
    {
        if (GlobalConnection == null)
        {
            return;
        }
        // The stored instance is passed on, so the delete uses its Name rather than the casing of
        // connName.
        if (DataConnections.TryGetValue(connName.ToLower(), out DataConnection existing))
        {
            DetachConnection(existing);
        }
    }


    public DataConnection GetDataConnection(string name)
    {
        if (DataConnections.TryGetValue(name.ToLower(), out DataConnection existing))
        {
            return existing;
        }
        _logger.LogWarning("Connection '{Name}' not found.", name);
        throw new KeyNotFoundException(name);
    }

    public IDbConnection GetDbConnection(string name)
    {
        return ConnectionFactory.GetDbConnection(GetDataConnection(name), DatabaseEngine.SqlServer);
    }
}
