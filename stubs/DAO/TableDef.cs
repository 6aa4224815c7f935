// Stand-in for Microsoft DAO's TableDef: a table of a Database (its name, its columns as Fields).
namespace DAO
{
    public class TableDef
    {
        private readonly Database _db;
        internal TableDef(Database db, string name) { _db = db; Name = name; }
        public string Name { get; }
        public Fields Fields => new Recordset(_db, "SELECT * FROM [" + Name + "] LIMIT 0").Fields;
    }
}
