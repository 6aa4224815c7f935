// Stand-in for the Renlarex host: one table of the entity layer (MainDevice.Entities.<Table>): GetItem reads the
// row with the given key values (in the key order the host uses for that table) into a new item; an item's
// property takes the column of its name, or of its name without the suffix "Value". No row gives null.
using System;
using System.Globalization;
using System.Linq;
using Renlarex.OfficeLine.Data;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EntityTable<TItem> where TItem : class, new()
    {
        private readonly GenericDevice _device;
        private readonly string _table;
        private readonly string[] _keys;

        public EntityTable(GenericDevice device, string table, params string[] keyColumns)
        {
            _device = device;
            _table = table;
            _keys = keyColumns;
        }

        public TItem GetItem(params object[] keyValues)
        {
            if (keyValues.Length != _keys.Length) throw new ArgumentException("GetItem of " + _table + " takes " + string.Join(", ", _keys) + ".");
            var cmd = _device.GenericConnection.NewCommand("SELECT * FROM " + _table + " WHERE " + string.Join(" AND ", _keys.Select(k => k + " = @" + k)));
            for (int i = 0; i < _keys.Length; i++)
            {
                var p = cmd.CreateParameter();
                p.ParameterName = "@" + _keys[i];
                p.Value = keyValues[i] ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            using (var r = cmd.ExecuteReader())
            {
                if (!r.Read()) return null;
                return Read(r);
            }
        }

        /// <summary>A new empty item of this table (an EntityItem saves into the table).</summary>
        public TItem CreateItem()
        {
            var item = new TItem();
            if (item is Renlarex.OfficeLine.Data.Entities.EntityItem e)
            {
                e.Device = _device;
                e.TableName = _table;
                e.KeyColumns = _keys;
            }
            return item;
        }

        /// <summary>The rows matching every clause parameter.</summary>
        public System.Collections.Generic.List<TItem> GetList(QueryParameterList parameters)
        {
            var cmd = _device.GenericConnection.CreateSqlStringCommand(string.Empty);
            cmd.CommandText = "SELECT * FROM " + _table + " t WHERE " + parameters.ToWhere(cmd, "t");
            var list = new System.Collections.Generic.List<TItem>();
            using (var r = cmd.ExecuteReader())
                while (r.Read()) list.Add(Read(r));
            return list;
        }

        private TItem Read(System.Data.IDataRecord r)
        {
            {
                var item = CreateItem();
                foreach (var prop in typeof(TItem).GetProperties().Where(p => p.CanWrite))
                {
                    var column = prop.Name;
                    int ord = Ordinal(r, column);
                    if (ord < 0 && column.EndsWith("Value")) ord = Ordinal(r, column.Substring(0, column.Length - 5));
                    if (ord < 0 || r.IsDBNull(ord)) continue;
                    var type = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType;
                    var value = r.GetValue(ord);
                    prop.SetValue(item, type == typeof(DateTime) ? Renlarex.Core.Tools.ConversionHelper.ToDateTime(value)
                                        : Convert.ChangeType(value, type, CultureInfo.InvariantCulture));
                }
                return item;
            }
        }

        private static int Ordinal(System.Data.IDataRecord r, string name)
        {
            for (int i = 0; i < r.FieldCount; i++)
                if (string.Equals(r.GetName(i), name, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }
    }
}
