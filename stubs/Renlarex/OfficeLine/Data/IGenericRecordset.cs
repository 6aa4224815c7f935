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
    public enum GenericRecordsetState
    {
        Closed = 0,
        Open = 1
    }

    public interface IGenericRecordset : IGenericRecord, IDisposable
    {
        GenericRecordsetState State { get; }
        void Close();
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
    /// after FROM, matching the row by the values it was read with. It is also an IGenericReader: Read steps onto the
    /// first row, then onward.</summary>
    internal sealed class GenericRecordset : IGenericRecordset, IGenericReader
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

        public GenericRecordsetState State { get; private set; } = GenericRecordsetState.Open;
        public void Close() => State = GenericRecordsetState.Closed;
        public void Dispose() => Close();

        // IGenericReader
        private bool _readStarted;
        public bool Read()
        {
            if (_readStarted) _pos++;
            _readStarted = true;
            return !EOF;
        }
        public bool Contains(string name) => _columns.Exists(c => string.Equals(c, name, StringComparison.OrdinalIgnoreCase));
        public object GetValue(string name) => this[name];
        public object this[int i] => Current[i];
        public int GetOrdinal(string name) => Ordinal(name);
        public int FieldCount => _columns.Count;
        public int Depth => 0;
        public bool IsClosed => State == GenericRecordsetState.Closed;
        public int RecordsAffected => -1;
        public bool NextResult() => false;
        public DataTable GetSchemaTable() => throw new NotSupportedException();
        public string GetName(int i) => _columns[i];
        public object GetValue(int i) => Current[i];
        public int GetValues(object[] values) { var c = Current; Array.Copy(c, values, Math.Min(values.Length, c.Length)); return Math.Min(values.Length, c.Length); }
        public bool IsDBNull(int i) => ConversionHelper.IsNullValue(Current[i]);
        public string GetDataTypeName(int i) => GetFieldType(i).Name;
        public Type GetFieldType(int i) => _rows.Count > 0 && _rows[0][i] != null ? _rows[0][i].GetType() : typeof(object);
        public bool GetBoolean(int i) => ConversionHelper.ToBoolean(Current[i]);
        public byte GetByte(int i) => ConversionHelper.ToByte(Current[i]);
        public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length) => throw new NotSupportedException();
        public char GetChar(int i) => Convert.ToChar(Current[i]);
        public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length) => throw new NotSupportedException();
        public IDataReader GetData(int i) => throw new NotSupportedException();
        public DateTime GetDateTime(int i) => ConversionHelper.ToDateTime(Current[i]);
        public decimal GetDecimal(int i) => ConversionHelper.ToDecimal(Current[i]);
        public double GetDouble(int i) => ConversionHelper.ToDouble(Current[i]);
        public float GetFloat(int i) => ConversionHelper.ToSingle(Current[i]);
        public Guid GetGuid(int i) => (Guid)Current[i];
        public short GetInt16(int i) => ConversionHelper.ToInt16(Current[i]);
        public int GetInt32(int i) => ConversionHelper.ToInt32(Current[i]);
        public long GetInt64(int i) => ConversionHelper.ToInt64(Current[i]);
        public string GetString(int i) => ConversionHelper.ToString(Current[i]);
    }
}
