// Stand-in for the Renlarex host: an entity (one row of a company table) that can save itself (Renlarex.OfficeLine.Data.Entities.EntityItem).
// The columns are the item's public settable properties; the table, its key and the device are set by the EntityTable that
// made or read the item; Save writes the row (the row with the same key is replaced).
using System.Linq;
using System.Reflection;

namespace Renlarex.OfficeLine.Data.Entities
{
    public abstract class EntityItem
    {
        internal GenericDevice Device { get; set; }
        internal string TableName { get; set; }
        internal string[] KeyColumns { get; set; }

        public bool Save()
        {
            var cols = GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.CanWrite && p.GetIndexParameters().Length == 0).ToList();
            var conn = Device.ConnectionAdoNet.RealConnection;
            using (var del = conn.CreateCommand())
            using (var ins = conn.CreateCommand())
            {
                del.Transaction = ins.Transaction = Device.ConnectionAdoNet.RealTransaction;
                del.CommandText = "DELETE FROM " + TableName + " WHERE " + string.Join(" AND ", KeyColumns.Select(k => k + " = @" + k));
                foreach (var k in KeyColumns) GenericDevice.AddParameter(del, k, cols.First(c => c.Name == k).GetValue(this));
                del.ExecuteNonQuery();
                ins.CommandText = "INSERT INTO " + TableName + " (" + string.Join(", ", cols.Select(c => c.Name)) + ") VALUES (" + string.Join(", ", cols.Select(c => "@" + c.Name)) + ")";
                foreach (var c in cols)
                {
                    var v = c.GetValue(this);
                    GenericDevice.AddParameter(ins, c.Name, v is bool b ? (object)(short)(b ? -1 : 0) : v);
                }
                return ins.ExecuteNonQuery() == 1;
            }
        }
    }
}
