// Stand-in for Microsoft DAO's DBEngine (COM ProgId DAO.DBEngine.120 / DAO.DBEngine.36): opens an Access database,
// here a SQLite file of the same path (made when missing), as a DAO.Database.
using System.Runtime.InteropServices;

namespace DAO
{
    [ProgId("DAO.DBEngine.120")]
    [ComVisible(true)]
    public class DBEngine
    {
        public Database OpenDatabase(string name, object options = null, object readOnly = null, object connect = null) => new Database(name);
    }
}
