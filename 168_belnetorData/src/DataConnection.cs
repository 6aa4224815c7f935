using System.Data;
using System.Data.SqlClient;
using System.Text.Json.Serialization;

namespace belnetor.Data
{
    /// <summary>
    /// Settings for connection to a datase
    /// </summary>
    public class DataConnection
    {
        /// <summary>
        /// The name of the database server
        /// </summary>
        public string Server { get; set; } = "";
        /// <summary>
        /// The name of the datatbase
        /// </summary>
        public string Database { get; set; } = "";
        /// <summary>
        /// The username to connect to the database
        /// </summary>
        public string User { get; set; } = "";

        /// <summary>
        /// Authentication token
        /// </summary>
        public string Token { get; set; }

        /// <summary>
        /// Name is computed lazily from Database and ManId and then kept. Changing Database or
        /// ManId later does not change a Name that was already built or set.
        /// </summary>
        private string _name;

        /// <summary>
        /// The Name or key of connection
        /// </summary>
        public string Name { get { if (string.IsNullOrWhiteSpace(Database)) return string.Empty; if (string.IsNullOrWhiteSpace(_name)) _name = GetConnectionId(Database, ManId); return _name; } set { _name = value; } }
        /// <summary>
        /// Connection description
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// The Password to connect to the database
        /// </summary>
        public string Password { get; set; }

        /// <summary>
        /// A nullable backing field lets ManId read as 0 until it is assigned.
        /// </summary>
        private short? _manId;

        /// <summary>
        /// Mandant/Tenant
        /// </summary>
        public short ManId { get { return _manId.GetValueOrDefault(); } set { _manId = value; } }

        /// <summary>
        /// Name of ipc database
        /// </summary>
        public string OLDatabase { get; set; }

        /// <summary>
        /// User for ipc database
        /// </summary>
        public string OLUser { get; set; }

        /// <summary>
        /// User password for ipc database
        /// </summary>
        public string OLPassword { get; set; }

        /// <summary>
        /// Indicator if IPC database has been specified
        /// </summary>
        [JsonIgnore]
        public bool OLConnectionDefined { get { return !string.IsNullOrWhiteSpace(OLDatabase) && !string.IsNullOrWhiteSpace(OLUser); } }

        /// <summary>
        /// Clone object data
        /// </summary>
        /// <returns>copy of object with data</returns>
        public DataConnection Clone()
        {
            // This is a shallow copy. All members are strings or value types, so the copy does not
            // share anything that can change.
            return (DataConnection)MemberwiseClone();
        }

        /// <summary>
        /// The database name is lowercased so the id does not depend on case. For example, "Sales"
        /// with tenant 3 gives "sales_3".
        /// </summary>
        public static string GetConnectionId(string database, short manId) => $"{database.ToLower()}_{manId}";
        /// <summary>
        /// The caller owns the returned connection and must open and dispose it. Null fields become
        /// empty strings so the builder accepts them.
        /// </summary>
        public IDbConnection GetDbConnection()
        {
            var builder = new SqlConnectionStringBuilder
            {
                DataSource = Server ?? "",
                InitialCatalog = Database ?? "",
                UserID = User ?? "",
                Password = Password ?? ""
            };
            return new SqlConnection(builder.ConnectionString);
        }
    }
}
