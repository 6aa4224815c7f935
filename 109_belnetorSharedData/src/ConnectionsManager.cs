/*
 * Keeps one process-wide set of named data connections, keyed by lowercase name and loaded from
 * DataConnectionProvider when the instance is first built, but only if a global configuration
 * connection exists. Most register, look-up and delete operations throw InvalidOperationException
 * while no global connection is defined. Adding a connection registers it in memory, raises
 * ConnectionAttached and then saves it to the provider. Deleting removes it from memory, raises
 * ConnectionDetached and then deletes it from the provider. Attaching a global connection saves
 * it, reloads everything and raises GlobalConnectionAttached.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using NLog;
using belnetor.Shared.Data;


namespace belnetor.Shared.Data
{
    public class ConnectionsManager
    {
        #region LOGGER
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        #endregion

        #region SINGLETON
        /// <summary>
        /// Lazy builds the instance once, on the first read of Instance, and the constructor loads
        /// all connections at that moment.
        /// </summary>
        private static readonly Lazy<ConnectionsManager> lazy =
            new Lazy<ConnectionsManager>(() => new ConnectionsManager());
        public static ConnectionsManager Instance { get { return lazy.Value; } }
        #endregion

        #region CONSTRUCTORS
        private ConnectionsManager()
        {
            logger.Debug("Initializing ConnectionsManager");
            InitConnections();
        }
        #endregion

        #region INIT
        private void InitConnections()
        {
            InitGlobalConnection();
            InitRegisteredConnections();
        }

        private void InitRegisteredConnections()
        {
            // The dictionary is replaced on each init, so a reload after AttachGlobalConnection
            // discards connections held only in memory and keeps the provider's list. Without a
            // global connection it stays empty.
            DataConnections = new ConcurrentDictionary<string, DataConnection>();

            if (_globalConn == null)
                return;

            var connections = DataConnectionProvider.Get();
            foreach (DataConnection conn in connections)
            {
                // If the provider returns two names that differ only in case, TryAdd keeps the
                // first and the second is still logged as initialized.
                DataConnections.TryAdd(conn.Name.ToLower(), conn);
                logger.Info($"Connection {conn.Name} initialized");
            }
        }

        private void InitGlobalConnection()
        {
           _globalConn = GlobalDataConnectionProvider.Get();

            if (_globalConn == null)
            {
                logger.Info("Global configuration connection not defined");
            }
            else
                logger.Info($"global connection {_globalConn.Name} initialized.");
        }

        public void AttachGlobalConnection(DataConnection conn)
        {
            // A connection that is not alive is ignored: nothing is saved and no event is raised.
            if (!conn.IsAlive())
                return;

            GlobalDataConnectionProvider.Save(conn);
            logger.Info($"Global connection {conn.Name} attached.");
            // The save must come first, because InitGlobalConnection reads the global connection
            // back from the provider.
            InitConnections();
            GlobalConnectionAttached?.Invoke(this, new DataConnectionEventArgs(conn));
        }
        #endregion
       
      


        #region ATTACH && DETACH
        private void AttachConnection(object sender, DataConnection conn)
        {
            if (_globalConn == null)
                throw new InvalidOperationException(Properties.Resources.errGlobalConnectionNotDefined);

            if (!conn.IsAlive())
                return;

            // Names are compared through ToLower, so "Main" collides with an existing "main" and
            // throws. If another thread adds the key between this check and TryAdd, TryAdd returns
            // false and no event fires.
            if (DataConnections.ContainsKey(conn.Name.ToLower()))
                throw new ArgumentException(string.Format(Properties.Resources.errConnectionExists, conn.Name));

            if (DataConnections.TryAdd(conn.Name.ToLower(), conn))
            {
                ConnectionAttached?.Invoke(this, new DataConnectionEventArgs(conn));
                logger.Info($"Connection {conn.Name} attached.");
            }
        }

        private DataConnection DetachConnection(DataConnection conn)
        {
            if ( _globalConn == null)
                throw new InvalidOperationException(Properties.Resources.errGlobalConnectionNotDefined);

            // If the name is not registered, connection stays null, no event is raised and null is
            // returned, though the detach is still logged.
            if (DataConnections.TryRemove(conn.Name.ToLower(), out DataConnection connection))
                ConnectionDetached?.Invoke(this, new DataConnectionEventArgs(connection));

            logger.Info($"Connection {conn.Name} dettached.");
            return connection;
        }

        #endregion

        #region EVENT HANDLERS
        public delegate void DataConnectionEventHandler(object sender, DataConnectionEventArgs e);
        public event DataConnectionEventHandler ConnectionAttached;
        public event DataConnectionEventHandler ConnectionDetached;

        public event DataConnectionEventHandler GlobalConnectionAttached;
        #endregion
        #region METHODS 
        public void DeleteConnection(string name)
        {
            if (_globalConn == null)
                throw new InvalidOperationException(Properties.Resources.errGlobalConnectionNotDefined);

            // This is a linear, case-insensitive scan over the registered values rather than a key
            // lookup.
            DataConnection conn = this.DataConnections.Values.FirstOrDefault<DataConnection>(
               x => x.Name.ToLower() == name.ToLower());
            if (conn == null)
                return;

            DataConnection removedConn = DetachConnection(conn);
            DataConnectionProvider.Delete(removedConn);
            logger.Info($"Connection {conn.Name} deleted.");
        }

        public void AddConnection(DataConnection conn)
        {
            if (_globalConn == null)
                throw new InvalidOperationException(Properties.Resources.errGlobalConnectionNotDefined);

            // Defaulting the token means GetDataConnections("connection") also finds connections
            // added with no token.
            if (string.IsNullOrWhiteSpace(conn.Token))
                conn.Token = "Connection";

            AttachConnection(this, conn);
            // AttachConnection returns silently for a dead connection, so this check saves only
            // the exact instance that is now registered.
            if (!DataConnections.TryGetValue(conn.Name.ToLower(), out DataConnection registered)
                || !ReferenceEquals(registered, conn))
                return;
            DataConnectionProvider.Save(conn);
            logger.Info($"Connection {conn.Name} added.");
        }

        /// <summary>
        /// Keys are lowercase names. The setter is private because the init steps replace the whole
        /// dictionary.
        /// </summary>
        public ConcurrentDictionary<string,  DataConnection>  DataConnections {get;private set;}

        public IEnumerable<DataConnection> GetDataConnections(string token)
        {
           // Unlike the other lookups, this one does not check for a global connection. It returns
           // a lazy query over the live values, with both tokens lowercased.
           return this.DataConnections.Values.Where(x => x.Token.ToLower() == token.ToLower());
        }

        public DataConnection GetDataConnection(string name)
        {
            if (_globalConn == null)
                throw new InvalidOperationException(Properties.Resources.errGlobalConnectionNotDefined);

            // The key is lowercased, so "MAIN" finds a connection registered as "Main".
            if (DataConnections.TryGetValue(name.ToLower(), out DataConnection conn))
                return conn;
            else
                throw new KeyNotFoundException(string.Format(Properties.Resources.errConnectionNotExists, name));
        }

        /// <summary>
        /// This inherits GetDataConnection's exceptions for an undefined global connection or an
        /// unknown name.
        /// </summary>
        public IDbConnection GetDbConnection(string name)
        {
            return this.GetDataConnection(name).GetDbConnection();
        }

        #endregion

        /// <summary>
        /// This is set only by InitGlobalConnection, and null here is what blocks the guarded
        /// operations.
        /// </summary>
        DataConnection _globalConn;
        public DataConnection GlobalConnection { get => _globalConn; }

        public bool GlobalConnectionDefined()
        {
            return _globalConn != null;
        }
        
    }
}
