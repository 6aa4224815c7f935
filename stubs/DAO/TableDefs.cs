// Stand-in for Microsoft DAO's TableDefs: the tables of a Database by name; an unknown name is an error (3265).
using System;
using System.Runtime.InteropServices;

namespace DAO
{
    public class TableDefs
    {
        private readonly Database _db;
        internal TableDefs(Database db) { _db = db; }

        /// <summary>The tables are read from the file on each lookup: nothing to refresh.</summary>
        public void Refresh() { }

        public TableDef this[object item]
        {
            get
            {
                using (var cmd = _db.Connection.CreateCommand())
                {
                    cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name = $n COLLATE NOCASE";
                    cmd.Parameters.AddWithValue("$n", Convert.ToString(item));
                    var name = cmd.ExecuteScalar() as string;
                    if (name == null) throw new COMException("Item not found in this collection.", 3265);
                    return new TableDef(_db, name);
                }
            }
        }
    }
}
