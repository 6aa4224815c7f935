// Stand-in for the Renlarex host: a record set of the company database with a cursor (EOF/BOF, Move*), fields
// set through the default property and Update writing the changed fields back (Renlarex.OfficeLine.Data.IGenericRecordset).
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Text.RegularExpressions;
using Renlarex.Core.Tools;

namespace Renlarex.OfficeLine.Data
{
    public interface IGenericRecordset : IGenericRecord, IDisposable
    {
        bool EOF { get; }
        bool BOF { get; }
        int RecordCount { get; }
        bool HasRows { get; }
        object this[string name] { get; set; }
        void MoveFirst();
        void MoveNext();
        void MovePrevious();
        void MoveLast();
        void Update();
    }

    /// <summary>The rows are read at once; Update writes the changed fields of the current row to the table named
    /// after FROM, matching the row by the values it was read with.</summary>
    internal sealed class GenericRecordset : IGenericRecordset
    {
        private readonly GenericConnection _conn;
        private readonly string _table;
        private readonly List<string> _columns = new List<string>();
        private readonly List<object[]> _original = new List<object[]>();
        private readonly List<object[]> _rows = new List<object[]>();
        private readonly Dictionary<string, object> _changed = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private int _pos;

        public GenericRecordset(GenericConnection conn, string sql)
        {
            _conn = conn;
            var m = Regex.Match(sql, @"\bFROM\s+(?:dbo\.)?\[?([A-Za-z0-9_]+)\]?", RegexOptions.IgnoreCase);
            _table = m.Success ? m.Groups[1].Value : null;
            using (var r = conn.NewCommand(sql).ExecuteReader())
            {
                for (var i = 0; i < r.FieldCount; i++) _columns.Add(r.GetName(i));
                while (r.Read())
                {
                    var values = new object[r.FieldCount];
                    r.GetValues(values);
                    _rows.Add(values);
                    _original.Add((object[])values.Clone());
                }
            }
        }

        public bool EOF => _pos >= _rows.Count || _rows.Count == 0;
        public bool BOF => _pos < 0 || _rows.Count == 0;
        public int RecordCount => _rows.Count;
        public bool HasRows => _rows.Count > 0;

        private int Ordinal(string name)
        {
            var i = _columns.FindIndex(c => string.Equals(c, name, StringComparison.OrdinalIgnoreCase));
            if (i < 0) throw new IndexOutOfRangeException("Column not in the record set: " + name);
            return i;
        }

        private object[] Current
        {
            get
            {
                if (EOF || BOF) throw new InvalidOperationException("No current record.");
                return _rows[_pos];
            }
        }

        public object this[string name]
        {
            get => Current[Ordinal(name)];
            set
            {
                Current[Ordinal(name)] = value;
                _changed[name] = value;
            }
        }

        public void MoveFirst() { _pos = 0; _changed.Clear(); }
        public void MoveNext() { _pos++; _changed.Clear(); }
        public void MovePrevious() { _pos--; _changed.Clear(); }
        public void MoveLast() { _pos = _rows.Count - 1; _changed.Clear(); }

        public void Update()
        {
            if (_changed.Count == 0) return;
            if (_table == null) throw new InvalidOperationException("The record set has no table to update.");
            var cmd = _conn.NewCommand(null);
            var set = new List<string>();
            var n = 0;
            foreach (var kv in _changed)
            {
                set.Add(kv.Key + " = @p" + n);
                GenericDevice.AddParameter(cmd, "p" + n++, kv.Value);
            }
            var where = new List<string>();
            var original = _original[_pos];
            for (var i = 0; i < _columns.Count; i++)
            {
                if (original[i] == null || original[i] is DBNull) { where.Add(_columns[i] + " IS NULL"); continue; }
                where.Add(_columns[i] + " = @p" + n);
                GenericDevice.AddParameter(cmd, "p" + n++, original[i]);
            }
            cmd.CommandText = "UPDATE " + _table + " SET " + string.Join(", ", set) + " WHERE " + string.Join(" AND ", where);
            cmd.ExecuteNonQuery();
            _original[_pos] = (object[])_rows[_pos].Clone();
            _changed.Clear();
        }

        private object V(string name) => Current[Ordinal(name)];
        public string GetString(string name) => ConversionHelper.ToString(V(name));
        public short GetInt16(string name) => ConversionHelper.ToInt16(V(name));
        public int GetInt32(string name) => ConversionHelper.ToInt32(V(name));
        public decimal GetDecimal(string name) => ConversionHelper.ToDecimal(V(name));
        public double GetDouble(string name) => ConversionHelper.ToDouble(V(name));
        public DateTime GetDateTime(string name) => ConversionHelper.ToDateTime(V(name));
        public bool GetBoolean(string name) => ConversionHelper.ToBoolean(V(name));
        public bool GetDBBoolean(string name) => ConversionHelper.ToBoolean(V(name));
        public DateTime? GetNullableDateTime(string name) { var v = V(name); return ConversionHelper.IsNullValue(v) ? (DateTime?)null : ConversionHelper.ToDateTime(v); }
        public decimal? GetNullableDecimal(string name) { var v = V(name); return ConversionHelper.IsNullValue(v) ? (decimal?)null : ConversionHelper.ToDecimal(v); }

        public bool IsDBNull(string name) => ConversionHelper.IsNullValue(V(name));

        public void Dispose() { }
    }
}
