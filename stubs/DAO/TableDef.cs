// Stand-in for Microsoft DAO's TableDef: a table of a Database (its name).
namespace DAO
{
    public class TableDef
    {
        internal TableDef(string name) { Name = name; }
        public string Name { get; }
    }
}
