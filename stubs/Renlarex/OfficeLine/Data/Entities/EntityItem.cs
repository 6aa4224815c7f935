// Stand-in for the Renlarex host: the base of the entity items (Renlarex.OfficeLine.Data.Entities.EntityItem). An item
// read or created through MainDevice.Entities knows its table and key; Save writes its properties to the columns of the
// same name (UPDATE of the key's row, or INSERT when there is none), and its user-defined fields (USER_…) likewise.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Data.Entities
{
    public abstract class EntityItem
    {
        internal GenericDevice Device { get; private set; }
        internal string Table { get; private set; }
        internal string[] Keys { get; private set; }

        public UserDefinedFieldValueCollection UserDefinedFields { get; } = new UserDefinedFieldValueCollection();

        /// <summary>The change state the caller gives the item (101).</summary>
        public EntityDataState State { get; set; }

        private EntityContainer _container;

        /// <summary>The values of every column of the row the item was read from, by column name. A value set through it also
        /// sets the item's property (or user field) of that name; a container given to the item (a copy of another item's)
        /// sets each of its values so (124).</summary>
        public EntityContainer Container
        {
            get => _container ?? (_container = new EntityContainer(this));
            set
            {
                _container = new EntityContainer(this);
                if (value != null) foreach (var kv in value) _container[kv.Key] = kv.Value;
            }
        }

        /// <summary>Whether the item was created or changed since it was read or saved.</summary>
        public bool IsDirty() => State != EntityDataState.Unchanged;
        /// <summary>The same for the item (the stand-in keeps no related items that could be dirty on their own).</summary>
        public bool IsDirty(bool includeRelated) => IsDirty();

        /// <summary>Save that reports a failure in its result instead of throwing.</summary>
        public DataAccessResult TrySave()
        {
            try
            {
                Save();
                State = EntityDataState.Unchanged;
                return new DataAccessResult { ItemsAffected = 1, IsSucceeded = true };
            }
            catch (Exception e)
            {
                return new DataAccessResult { ReasonForFailure = DataAccessReasonForFailure.Unexpected, ExceptionOccurred = e };
            }
        }

        internal void SetColumn(string name, object value)
        {
            var prop = Columns(GetType()).FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
            if (prop == null)
            {
                var field = UserDefinedFields[name];
                if (field != null) field.Value = value;
            }
            else if (value == null || value is DBNull)
            {
                if (!prop.PropertyType.IsValueType || Nullable.GetUnderlyingType(prop.PropertyType) != null) prop.SetValue(this, null);
            }
            else
            {
                var type = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType;
                prop.SetValue(this, type == typeof(DateTime) ? Renlarex.Core.Tools.ConversionHelper.ToDateTime(value)
                                  : type == typeof(bool) ? Renlarex.Core.Tools.ConversionHelper.ToBoolean(value)
                                  : type.IsEnum ? Enum.ToObject(type, value)
                                  : Convert.ChangeType(value, type, CultureInfo.InvariantCulture));
            }
            if (State == EntityDataState.Unchanged && !_loading) State = EntityDataState.Modified;
        }

        private bool _loading;

        internal void Attach(GenericDevice device, string table, string[] keys)
        {
            Device = device;
            Table = table;
            Keys = keys;
            // the table's user-defined fields are there (empty) on a new item as on a read one
            foreach (var column in TableColumns(device.GenericConnection, table))
                if (column.StartsWith("USER_", StringComparison.OrdinalIgnoreCase) && UserDefinedFields[column] == null)
                    UserDefinedFields.Add(new UserDefinedFieldValue(column, column, 0, false, null, true, null));
        }

        internal static IEnumerable<PropertyInfo> Columns(Type t) => t.GetProperties(BindingFlags.Public | BindingFlags.Instance)
            .Where(p => p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0 && IsSimple(p.PropertyType));

        private static bool IsSimple(Type t)
        {
            t = Nullable.GetUnderlyingType(t) ?? t;
            return t.IsPrimitive || t.IsEnum || t == typeof(string) || t == typeof(decimal) || t == typeof(DateTime) || t == typeof(Guid) || t == typeof(byte[]);
        }

        /// <summary>Fills the item from the current row: each property from the column of its name, USER_ columns as
        /// user-defined fields.</summary>
        internal void Load(IDataRecord r)
        {
            _loading = true;
            try { LoadRow(r); } finally { _loading = false; }
        }

        private void LoadRow(IDataRecord r)
        {
            var props = Columns(GetType()).ToDictionary(p => p.Name, StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < r.FieldCount; i++)
            {
                var name = r.GetName(i);
                var value = r.IsDBNull(i) ? null : r.GetValue(i);
                Container[name] = value;
                if (props.TryGetValue(name, out var prop))
                {
                    if (value == null) continue;
                    var type = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType;
                    prop.SetValue(this, type == typeof(DateTime) ? Renlarex.Core.Tools.ConversionHelper.ToDateTime(value)
                                      : type == typeof(bool) ? Renlarex.Core.Tools.ConversionHelper.ToBoolean(value)
                                      : type.IsEnum ? Enum.ToObject(type, value)
                                      : Convert.ChangeType(value, type, CultureInfo.InvariantCulture));
                }
                else if (name.StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                    UserDefinedFields.Add(new UserDefinedFieldValue(name, name, 0, false, null, true, null) { Value = value });
            }
        }

        public bool Save() => Save(default(EntitySaveOptions));

        public virtual bool Save(EntitySaveOptions options)
        {
            if (Device == null) throw new InvalidOperationException(GetType().Name + " was not read or created through the entities of a company.");
            var conn = Device.GenericConnection;
            var columns = TableColumns(conn, Table);
            var values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (var p in Columns(GetType()).Where(p => columns.Contains(p.Name)))
            {
                var v = p.GetValue(this);
                values[p.Name] = v is bool b ? (object)(short)(b ? -1 : 0) : v;
            }
            foreach (var f in UserDefinedFields.Where(f => columns.Contains(f.Name)))
                values[f.Name] = f.Value;

            var where = string.Join(" AND ", Keys.Select(k => k + " = @" + k));
            bool exists;
            using (var cmd = conn.NewCommand("SELECT COUNT(*) FROM " + Table + " WHERE " + where))
            {
                foreach (var k in Keys) GenericDevice.AddParameter(cmd, k, values.TryGetValue(k, out var kv) ? kv : null);
                exists = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0;
            }
            var names = values.Keys.ToList();
            var sql = exists
                ? "UPDATE " + Table + " SET " + string.Join(", ", names.Where(n => !Keys.Contains(n, StringComparer.OrdinalIgnoreCase)).Select(n => n + " = @" + n)) + " WHERE " + where
                : "INSERT INTO " + Table + " (" + string.Join(", ", names) + ") VALUES (" + string.Join(", ", names.Select(n => "@" + n)) + ")";
            using (var cmd = conn.NewCommand(sql))
            {
                foreach (var n in names) GenericDevice.AddParameter(cmd, n, values[n]);
                cmd.ExecuteNonQuery();
            }
            SaveRelated(options);
            return true;
        }

        /// <summary>Saves the item's related rows after the item itself.</summary>
        protected virtual void SaveRelated(EntitySaveOptions options) { }

        internal static HashSet<string> TableColumns(GenericConnection conn, string table)
        {
            var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            using (var cmd = conn.NewCommand("SELECT * FROM " + table + " WHERE 1 = 0"))
            using (var r = cmd.ExecuteReader())
                for (int i = 0; i < r.FieldCount; i++) set.Add(r.GetName(i));
            return set;
        }
    }
}
