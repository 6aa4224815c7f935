// Stand-in for the Renlarex host: one table of the entity layer (MainDevice.Entities.<Table>): GetItem reads the
// row with the given key values (in the key order the host uses for that table) into a new item; an item's
// property takes the column of its name, or of its name without the suffix "Value". No row gives null.
using System;
using System.Globalization;
using System.Linq;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;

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

        /// <summary>The device of the company (its Save writes an item).</summary>
        public GenericDevice Adapter => _device;

        public TItem GetItem(params object[] keyValues)
        {
            // a trailing bool is the host's read-uncommitted flag
            if (keyValues.Length == _keys.Length + 1 && keyValues[keyValues.Length - 1] is bool)
                keyValues = keyValues.Take(_keys.Length).ToArray();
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

        /// <summary>A plain item (no entity) filled from the row: each property from the column of its name (a ...Value
        /// property from the column without the suffix).</summary>
        private static TItem ReadPlain(System.Data.IDataRecord r)
        {
                var item = new TItem();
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

        /// <summary>The first row matching the clause (column = value, ANDed), or null.</summary>
        public TItem GetItem(QueryParameterList clause) => GetList(clause).FirstOrDefault();

        /// <summary>The rows matching the clause, in the clause's sort order, else in key order.</summary>
        public System.Collections.Generic.List<TItem> GetList(QueryParameterList clause)
        {
            var cmd = _device.GenericConnection.NewCommand("");
            cmd.CommandText = "SELECT * FROM " + _table + " WHERE " + clause.ToWhere((name, value) => GenericDevice.AddParameter(cmd, name, value), "")
                + " ORDER BY " + (clause.ToOrderBy("") ?? string.Join(", ", _keys));
            var list = new System.Collections.Generic.List<TItem>();
            using (var r = cmd.ExecuteReader())
                while (r.Read()) list.Add(Read(r));
            return list;
        }

        /// <summary>The rows of the company (column Mandant), in key order.</summary>
        public System.Collections.Generic.List<TItem> GetList(short mandant)
        {
            var clause = new QueryParameterList();
            clause.AddClauseParameter("Mandant", mandant);
            return GetList(clause);
        }

        /// <summary>A new empty item of this table (saved by its Save).</summary>
        public TItem CreateItem() => Create();

        /// <summary>A new item (not yet saved) with its key set to the values, in key order.</summary>
        public TItem Create(params object[] keyValues)
        {
            var item = new TItem();
            for (int i = 0; i < _keys.Length && i < keyValues.Length; i++)
            {
                var prop = typeof(TItem).GetProperty(_keys[i]);
                var type = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType;
                prop.SetValue(item, Convert.ChangeType(keyValues[i], type, CultureInfo.InvariantCulture));
            }
            (item as EntityItem)?.Attach(_device, _table, _keys);
            if (item is EntityItem created) created.State = EntityDataState.New;
            return item;
        }

        private TItem Read(System.Data.IDataRecord r)
        {
            if (!typeof(EntityItem).IsAssignableFrom(typeof(TItem))) return ReadPlain(r);
            var item = new TItem();
            var entity = (EntityItem)(object)item;
            entity.Load(r);
            entity.Attach(_device, _table, _keys);
            return item;
        }

        private static int Ordinal(System.Data.IDataRecord r, string name)
        {
            for (int i = 0; i < r.FieldCount; i++)
                if (string.Equals(r.GetName(i), name, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }
    }
}
